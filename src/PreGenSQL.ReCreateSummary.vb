Imports System.Text
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class PreGenSQL


    ''' <summary>
    ''' Returns the column name ("ProductName" or "ProductName1") that reports use for product
    ''' names. It starts from "ProductName" and changes only when the stored setting is numeric and
    ''' equals 99 or 98. For example, with 99 and langID 1 it gives "ProductName1", and with 98 and
    ''' langID 1 it gives "ProductName". Any other value leaves the default in place.
    ''' </summary>
    Private Shared Function GetProductNameForReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
        GetProductNameForReport = "ProductName"

        Dim dt As DataTable
        Dim sqlSelect As String

        ' Only the first row of this lookup is read. When there are no rows, the default from
        ' above is kept.
        sqlSelect = "select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=8 AND KeyID=1"
        dt = dbUtil.List(sqlSelect, objCnn)
        If dt.Rows.Count > 0 Then
            ' The IsNumeric guard comes before the numeric comparisons, so a non-numeric
            ' PropertyValue keeps the default instead of raising a conversion error.
            If IsNumeric(dt.Rows(0)("PropertyValue")) Then
                If dt.Rows(0)("PropertyValue") = 99 Then
                    If langID = 1 Then
                        GetProductNameForReport = "ProductName1"
                    Else
                        GetProductNameForReport = "ProductName"
                    End If
                ElseIf dt.Rows(0)("PropertyValue") = 98 Then
                    If langID = 1 Then
                        GetProductNameForReport = "ProductName"
                    Else
                        GetProductNameForReport = "ProductName1"
                    End If
                End If
            End If
        End If
    End Function


#Region "SummaryData"

    ''' <summary>
    ''' Fills the staging table ReportSummaryForReCreateSummary under a fresh GUID key, with one row
    ''' for each matching (report type, shop, session date). It returns that key so callers can
    ''' select the staged rows and later delete them. startDate and endDate are concatenated
    ''' unquoted, so they must already be SQL date literals.
    ''' </summary>
    Public Shared Function InsertDataInReportSummaryForReCreateSummary(ByVal dbUtil As CDBUtil, objCnn As MySqlConnection, ByVal groupOfReportType As String, ByVal shopID As String, ByVal startDate As String, ByVal endDate As String, ByVal recreateAllData As Boolean) As String

        ' An empty list becomes "-1" so the IN clause below is never "IN ()", which MySQL rejects
        ' as a syntax error.
        If groupOfReportType = "" Then
            groupOfReportType = "-1"
        End If
        Dim strShop As String
        ' "0" or an empty value means no shop filter. Any other value is pasted into the IN list
        ' as it stands, so it must be a comma-separated list of IDs.
        If shopID = "0" Or shopID = "" Then
            strShop = " "
        Else
            strShop = " AND s.ProductLevelID IN (" & shopID & ") "
        End If

        Dim reCreateKey As String = CreateNewGUID()

        Dim strSQL As String

        ' With recreateAllData, every session date and report type pair is staged. Without it,
        ' only pairs that ReportSummaryCreateDate has no row for, or that have IsEndDay = 0, are
        ' staged.
        If recreateAllData Then
            ' The INNER JOIN has no ON clause, which MySQL treats as a cross join. For example, 3
            ' SessionEndDayDetail rows in range and 2 selected report types give 6 staged rows.
            strSQL = "Insert INTO ReportSummaryForReCreateSummary(ReCreateKey, ReportTypeID, ShopID, SaleDate, InsertDateTime) " & _
                "Select '" & ReplaceSuitableStringForSQL(reCreateKey) & "', r.ReportTypeID, s.ProductLevelID, s.SessionDate, " & _
                 FormatDateTimeForMySQL(Now) & _
                " From SessionEndDayDetail s INNER JOIN ReportSummarySettingReportType r " & _
                "Where s.SessionDate >= " & startDate & " AND s.SessionDate <= " & endDate & _
                " AND  r.ReportTypeID IN (" & groupOfReportType & ") " & _
                strShop
        Else
            ' The LEFT OUTER JOIN plus the "rs.SaleDate IS NULL OR rs.IsEndDay = 0" test keeps
            ' only pairs that have no create-date record yet or whose record is not marked
            ' end-of-day.
            strSQL = "Insert INTO ReportSummaryForReCreateSummary(ReCreateKey, ReportTypeID, ShopID, SaleDate, InsertDateTime) " & _
                "Select '" & ReplaceSuitableStringForSQL(reCreateKey) & "', r.ReportTypeID, s.ProductLevelID, s.SessionDate, " & _
                 FormatDateTimeForMySQL(Now) & _
                " From SessionEndDayDetail s INNER JOIN ReportSummarySettingReportType r LEFT OUTER JOIN ReportSummaryCreateDate rs ON " & _
                " s.ProductLevelID = rs.ShopID AND s.SessionDate = rs.SaleDate AND r.ReportTypeID = rs.ReportTypeID " & _
                "Where s.SessionDate >= " & startDate & " AND s.SessionDate <= " & endDate & _
                " AND  r.ReportTypeID IN (" & groupOfReportType & ") " & _
                "AND (rs.SaleDate IS NULL OR rs.IsEndDay = 0) " & _
                strShop
        End If

        dbUtil.sqlExecute(strSQL, objCnn)

        Return reCreateKey
    End Function

    ''' <summary>
    ''' Runs the whole refresh in a fixed order: check both tables exist, stage the missing or
    ''' unfinished pairs, generate summaries per report type, record create dates, then remove the
    ''' staging rows. str holds the current step so a failure can be logged with its context.
    ''' </summary>
    Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal dbUtil As CDBUtil, objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByVal groupOfReportType As String, ByVal shopID As String, ByVal startDate As String, ByVal endDate As String)

        Dim str As String = ""
        Try
            str = "Check For ReportSummaryCreateDate"
            ' If either bookkeeping table is missing, the sub returns silently and generates
            ' nothing.
            If Not IsTableExist(dbUtil, objCnn, "ReportSummaryCreateDate") Then
                Exit Sub
            End If

            str = "Check For ReportSummaryForReCreateSummary"
            If Not IsTableExist(dbUtil, objCnn, "ReportSummaryForReCreateSummary") Then
                Exit Sub
            End If

            str = "Insert Data For ReportSummaryForReCreateSummary "
            ' Passing False stages only pairs that are not yet recorded or not yet end-of-day, so
            ' existing end-of-day summaries are not regenerated.
            Dim reCreateKey As String = InsertDataInReportSummaryForReCreateSummary(dbUtil, objCnn, groupOfReportType, shopID, startDate, endDate, False)

            Dim strSQL As String
            Dim dt As DataTable
            ' Each distinct report type under this key is processed once, no matter how many shops
            ' and dates it covers.
            strSQL = "Select Distinct ReportTypeID From ReportSummaryForReCreateSummary Where ReCreateKey = '" & ReplaceSuitableStringForSQL(reCreateKey) & "' "
            dt = dbUtil.List(strSQL, objCnn)
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                str = "PreGenSummaryDataProcess For ReportKey = '" & reCreateKey & "', ReportType = " & dt.Rows(i)("ReportTypeID")
                PreGenSummaryDataProcessToDatabase(dbUtil, objCnn, reCreateKey, dt.Rows(i)("ReportTypeID"), Nothing, Nothing)
            Next

            ' Create dates are recorded only after every report type has been generated. An
            ' exception in the loop skips this step and the cleanup below.
            InsertNewReportSummaryCreateDateFromReportKey(dbUtil, objCnn, reCreateKey)

            str = "Delete From ReportSummaryForReCreateSummary "
            ' Besides this run's rows, this also deletes any staging rows inserted more than three
            ' days ago. That clears leftovers from runs that failed before reaching this step.
            strSQL = "Delete From ReportSummaryForReCreateSummary Where (ReCreateKey = '" & ReplaceSuitableStringForSQL(reCreateKey) & "')" & _
                " OR (InsertDateTime < " & FormatDateTimeForMySQL(Now.AddDays(-3)) & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        Catch ex As Exception
            str = str & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, str)
        End Try
    End Sub

    Public Shared Function ListAllShopData(ByVal dbUtil As CDBUtil, objCnn As MySqlConnection) As DataTable
        ' Lists shops that are not deleted and have IsShop = 1, excluding ProductLevelID 1 and
        ' below, ordered by code and then name.
        Dim strSQL As String = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where Deleted = 0 AND IsShop = 1 AND ProductLevelID > 1 Order By ProductLevelCode, ProductLevelName "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    '''  Insert Data to ReportSummaryForReCreateSummary, For New Report and New ShopList
    ''' </summary>
    ''' <param name="dbUtil">CDBUtil</param>
    ''' <param name="objCnn">MySqlConnection</param>
    ''' <param name="staffRoleID">Integer</param>
    ''' <param name="groupOfReportType">String</param>
    ''' <param name="shopID">String</param>
    ''' <param name="startDate">String</param>
    ''' <param name="endDate">String</param>
    Public Shared Sub PreGenSummaryDataProcessForSelectShop(ByVal dbUtil As CDBUtil, objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByVal groupOfReportType As String, ByVal shopID As String, ByVal startDate As String, ByVal endDate As String)

        Dim str As String = ""
        Try
            str = "Check For ReportSummaryCreateDate"
            If Not IsTableExist(dbUtil, objCnn, "ReportSummaryCreateDate") Then
                Exit Sub
            End If

            str = "Check For ReportSummaryForReCreateSummary"
            If Not IsTableExist(dbUtil, objCnn, "ReportSummaryForReCreateSummary") Then
                Exit Sub
            End If

            ' The staging steps below repeat InsertDataInReportSummaryForReCreateSummary with
            ' recreateAllData False, inlined here. The only difference is that the step text
            ' includes the full SQL, so a failed insert logs the statement.
            If groupOfReportType = "" Then
                groupOfReportType = "-1"
            End If
            Dim strShop As String
            If shopID = "0" Or shopID = "" Then
                strShop = " "
            Else
                strShop = " AND s.ProductLevelID IN (" & shopID & ") "
            End If

            Dim reCreateKey As String = CreateNewGUID()

            Dim strSQL As String

            strSQL = "Insert INTO ReportSummaryForReCreateSummary(ReCreateKey, ReportTypeID, ShopID, SaleDate, InsertDateTime) " & _
                "Select '" & ReplaceSuitableStringForSQL(reCreateKey) & "', r.ReportTypeID, s.ProductLevelID, s.SessionDate, " & _
                 FormatDateTimeForMySQL(Now) & _
                " From SessionEndDayDetail s INNER JOIN ReportSummarySettingReportType r LEFT OUTER JOIN ReportSummaryCreateDate rs ON " & _
                " s.ProductLevelID = rs.ShopID AND s.SessionDate = rs.SaleDate AND r.ReportTypeID = rs.ReportTypeID " & _
                "Where s.SessionDate >= " & startDate & " AND s.SessionDate <= " & endDate & _
                " AND  r.ReportTypeID IN (" & groupOfReportType & ") " & _
                "AND (rs.SaleDate IS NULL OR rs.IsEndDay = 0) " & _
                strShop


            ' The SQL is put into str before execution so the error log shows the exact statement
            ' that failed.
            str = "Insert Data For ReportSummaryForReCreateSummary : " & strSQL
            dbUtil.sqlExecute(strSQL, objCnn)

            Dim dt As DataTable
            strSQL = "Select Distinct ReportTypeID From ReportSummaryForReCreateSummary Where ReCreateKey = '" & ReplaceSuitableStringForSQL(reCreateKey) & "' "
            dt = dbUtil.List(strSQL, objCnn)
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                str = "PreGenSummaryDataProcess For ReportKey = '" & reCreateKey & "', ReportType = " & dt.Rows(i)("ReportTypeID")
                PreGenSummaryDataProcessToDatabase(dbUtil, objCnn, reCreateKey, dt.Rows(i)("ReportTypeID"), Nothing, Nothing)
            Next

            InsertNewReportSummaryCreateDateFromReportKey(dbUtil, objCnn, reCreateKey)

            str = "Delete From ReportSummaryForReCreateSummary "
            strSQL = "Delete From ReportSummaryForReCreateSummary Where (ReCreateKey = '" & ReplaceSuitableStringForSQL(reCreateKey) & "')" & _
                " OR (InsertDateTime < " & FormatDateTimeForMySQL(Now.AddDays(-3)) & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        Catch ex As Exception
            str = str & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, str)
        End Try
    End Sub

    ''' <summary>
    ''' Stages rows in ReportSummaryForReCreateSummary for the cross product of report types, shops
    ''' and every day from startDate to endDate inclusive, and returns the new key. It sends one
    ''' multi-row INSERT per day. For example, 2 shops and 3 report types over 3 days send 3
    ''' statements of 6 rows each, 18 rows in total. If endDate is before startDate, nothing is
    ''' inserted, but a key is still returned.
    ''' </summary>
    Public Shared Function InsertDataToReportSummaryCreateDate(ByVal dbUtil As CDBUtil, objCnn As MySqlConnection, ByVal reportType() As Integer, ByVal shopID() As Integer, ByVal startDate As Date, ByVal endDate As Date) As String
        Dim reCreateKey As String = CreateNewGUID()
        Dim strValues As String
        Dim sqlInsert As String
        Dim strDate As String
        Dim strInsertDate As String = FormatDateForMySQL(Now)
        Dim dtCurDate As Date = startDate
        Dim sbValue As New StringBuilder
        Dim shopIndex As Integer
        Dim index As Integer

        ' Both bounds are inclusive. AddDays(1) at the end of the loop moves one calendar day at a
        ' time.
        While dtCurDate <= endDate
            strDate = FormatDateForMySQL(dtCurDate)

            For shopIndex = 0 To shopID.Length - 1
                For index = 0 To reportType.Length - 1
                    sbValue.Append("('" & ReplaceSuitableStringForSQL(reCreateKey) & "', " & reportType(index) & ", " & shopID(shopIndex) & ", " & strDate & ", " & strInsertDate & "), ")
                Next
            Next

            strValues = sbValue.ToString
            ' An empty shopID or reportType array leaves the builder empty, so that day's INSERT
            ' is skipped.
            If strValues <> "" Then
                ' Mid drops the trailing ", " left by the last tuple. MySQL accepts VALUE as a
                ' synonym for VALUES.
                sqlInsert = "Insert INTO ReportSummaryForReCreateSummary(ReCreateKey, ReportTypeID, ShopID, SaleDate, InsertDateTime) VALUE " & Mid(strValues, 1, Len(strValues) - 2)
                dbUtil.sqlExecute(sqlInsert, objCnn)
            End If
            ' The builder is cleared so each day's statement holds only that day's tuples.
            sbValue.Clear()
            dtCurDate = dtCurDate.AddDays(1)
        End While
        Return reCreateKey
    End Function

#End Region

End Class
