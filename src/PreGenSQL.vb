' Keeps the bookkeeping tables for pre-generated report summaries in MySQL and sends each report
' type number to the routine that builds its data.
' CheckAndCreateSummarySettingReportTypeAndReportLog creates any missing tables and columns. A run
' opens a ReportBatchLog row, stores its shops in ReportBatchShop, and writes one ReportLog row
' per report type with InsertNewReportLog, which clears that type's created-date marks for the
' range. When UpdateReportLog later closes a row with status 2, the marks are rebuilt from
' SessionEndDayDetail. PreGenSummaryDataProcessToDatabase passes dates as MySQL literals to the
' generator for each type. DeleteDataInPreGenSummaryTableFromReportKey clears summary rows and
' marks for the shops and dates queued under a re-create key.
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront
Imports POSCalculateDataForExport.POSCalculateDataForExport
Partial Public Class PreGenSQL
    ' Constant for report Type
    Public Const REPORTTYPE_SUMMARYDATA As Integer = 1
    Public Const REPORTTYPE_SUMMARYTRAN As Integer = 2
    Public Const REPORTTYPE_PAYMENTDATA As Integer = 3
    Public Const REPORTTYPE_PROMOTIONDATA As Integer = 4
    Public Const REPORTTYPE_HOURLYDATA As Integer = 5

    Public Const REPORTTYPE_SUMMARYPROMOTION As Integer = 6
    Public Const REPORTTYPE_PAYMENTJALDETRO As Integer = 7
    Public Const REPORTTYPE_SESSIONSUMMARY As Integer = 8
    Public Const REPORTTYPE_SUSHISALEFINAL As Integer = 9
    Public Const REPORTTYPE_SALEHOURLYDATA As Integer = 10
    Public Const REPORTTYPE_SALEMODEDATA As Integer = 11
    Public Const REPORTTYPE_STOCKDATA As Integer = 12
    Public Const REPORTTYPE_SALEMIX As Integer = 13

    Public Const REPORTTYPE_KDSPROCESSDATA As Integer = 14
    Public Const REPORTTYPE_DUMMTRANSANDPAYMENTDATA As Integer = 15
    Public Const REPORTTYPE_PRODUCTREPORT_SALENONSALE As Integer = 16
    Public Const REPORTTYPE_SALESUMMARYFROMORDERDETAIL As Integer = 17
    Public Const REPORTTYPE_SUMMARYDATABYSALEMODE As Integer = 18
    Public Const REPORTTYPE_CALCULATESALEDATAFOREXPORT As Integer = 19

    Public Const REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT As Integer = 20



    ''' <summary>
    ''' Each text name matches the number constant with the same prefix, but the text does not
    ''' always repeat the constant's name: REPORTTYPE_STOCKDATA_NAME is "StockOnly" and
    ''' REPORTTYPE_SUSHISALEFINAL_NAME is "FenmeNixSaleFinal".
    ''' </summary>
    Public Const REPORTTYPE_SUMMARYDATA_NAME As String = "SummaryData"
    Public Const REPORTTYPE_SUMMARYTRAN_NAME As String = "SummaryTran"
    Public Const REPORTTYPE_PAYMENTDATA_NAME As String = "PaymentData"
    Public Const REPORTTYPE_PROMOTIONDATA_NAME As String = "PromotionData"
    Public Const REPORTTYPE_HOURLYDATA_NAME As String = "HourlyData"
    Public Const REPORTTYPE_SUMMARYPROMOTION_NAME As String = "SummaryPromotion"
    Public Const REPORTTYPE_PAYMENTJALDETRO_NAME As String = "PaymentJaldetro"
    Public Const REPORTTYPE_SESSIONSUMMARY_NAME As String = "SessionSummary"
    Public Const REPORTTYPE_SUSHISALEFINAL_NAME As String = "FenmeNixSaleFinal"
    Public Const REPORTTYPE_SALEHOURLYDATA_NAME As String = "SaleHourlyData"
    Public Const REPORTTYPE_SALEMODEDATA_NAME As String = "SaleModeData"
    Public Const REPORTTYPE_STOCKDATA_NAME As String = "StockOnly"
    Public Const REPORTTYPE_SALEMIX_NAME As String = "SaleMix"
    Public Const REPORTTYPE_KDSPROCESSDATA_NAME As String = "KDSProcessData"

    Public Const REPORTTYPE_DUMMTRANSANDPAYMENTDATA_NAME As String = "DummyTranAndPaymentData"
    Public Const REPORTTYPE_PRODUCTREPORT_SALENONSALE_NAME As String = "ProductReport_SaleNonSale"
    Public Const REPORTTYPE_SALESUMMARYFROMORDERDETAIL_NAME As String = "SaleSummaryFromOrderDetail"
    Public Const REPORTTYPE_SUMMARYDATABYSALEMODE_NAME As String = "SummaryDataBySaleMode"
    Public Const REPORTTYPE_CALCULATESALEDATAFOREXPORT_NAME As String = "CalculateSaleDataForExport"
    Public Const REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT_NAME As String = "ProductInFlexibleSet"
    ''' <summary>
    ''' Returns every row and column of Property with no filter, so callers pick the values they
    ''' need from the table.
    ''' </summary>
    Public Shared Function GetProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select * From Property "
        Dim dtbProperty As DataTable = dbUtil.List(strSQL, objCnn)

        Return dtbProperty
    End Function

    ''' <summary>
    ''' Check and create summary setting report type
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <remarks></remarks>
    Public Shared Sub CheckAndCreateSummarySettingReportTypeAndReportLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection)
        ' Each step checks for one table or column and creates it only when it is missing, so
        ' running this again on a partly upgraded database adds only what is absent. The order
        ' matters because each ALTER needs the table created by an earlier step.
        Dim isExists As Boolean = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportSummarySettingReportType")
        Dim strSQL As String = ""
        If Not isExists Then
            ' ReportTypeID is the primary key, so each report type has at most one setting row.
            ' CheckAndInsertSummaryReportType relies on this when it inserts only missing types.
            strSQL = "CREATE TABLE ReportSummarySettingReportType (ReportTypeID tinyint NOT NULL DEFAULT '0',  SummaryName varchar(50) NULL, IsGenerate tinyint NOT NULL DEFAULT '0', PRIMARY KEY(ReportTypeID)) ENGINE=InnoDB;"
            dbUtil.sqlExecute(strSQL, objCnn)

        End If

        isExists = POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "ReportSummarySettingReportType", "Description")
        If Not isExists Then
            dbUtil.sqlExecute("ALTER TABLE ReportSummarySettingReportType ADD Description varchar(200) NULL", objCnn)
        End If
        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportSummarySetting")
        If Not isExists Then
            ' A new settings table starts with exactly one row of 5 days.
            ' UpdateNoDayForCreateReport and ResetStartAndEndDateInReportSummarySetting update
            ' without a WHERE clause, so they expect this single row.
            dbUtil.sqlExecute("create table ReportSummarySetting(NoDayForCreateReport int NOT NULL)", objCnn)
            dbUtil.sqlExecute("Insert INTO ReportSummarySetting(NoDayForCreateReport) VALUES(5)", objCnn)
        End If

        isExists = POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "ReportSummarySetting", "CreateReportStartDate")
        If Not isExists Then
            ' Both date columns are added when only the start column is missing, so the start
            ' column decides for the pair.
            dbUtil.sqlExecute("ALTER TABLE ReportSummarySetting ADD CreateReportStartDate date NULL", objCnn)
            dbUtil.sqlExecute("ALTER TABLE ReportSummarySetting ADD CreateReportEndDate date NULL", objCnn)
        End If
        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportBatchLog")
        If Not isExists Then

            dbUtil.sqlExecute("create table ReportBatchLog (BatchID int NOT NULL AUTO_INCREMENT PRIMARY KEY, TypeID int, Status tinyint, Remark text, StartTime datetime, EndTime datetime)", objCnn)
        End If

        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportLog")
        If Not isExists Then

            dbUtil.sqlExecute("create table ReportLog (ID int NOT NULL AUTO_INCREMENT PRIMARY KEY, DataType int, Status tinyint, Remark text, StartTime datetime, EndTime datetime, LogDateTime datetime)", objCnn)
        End If

        isExists = POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "ReportLog", "BatchID")
        If Not isExists Then
            ' Rows that existed before the column was added get BatchID 0, which UpdateReportLog
            ' and the batch filter below never match for a real batch.
            dbUtil.sqlExecute("ALTER TABLE ReportLog ADD BatchID int NOT NULL Default '0' FIRST", objCnn)
        End If

        isExists = POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "ReportLog", "ReportCalculateStartDate")
        If Not isExists Then
            dbUtil.sqlExecute("ALTER TABLE ReportLog ADD ReportCalculateStartDate date NULL After Remark", objCnn)
            dbUtil.sqlExecute("ALTER TABLE ReportLog ADD ReportCalculateEndDate date NULL After ReportCalculateStartDate", objCnn)
        End If

        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportBatchShop")
        If Not isExists Then

            ' The composite key stops the same shop from being listed twice in one batch.
            dbUtil.sqlExecute("Create table ReportBatchShop (BatchID int NOT NULL, ShopID int NOT NULL, Primary Key(BatchID, ShopID))", objCnn)
        End If

        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportSummaryCreateDate")
        If Not isExists Then

            ' A new mark table is filled right away from every successful log, because batchID 0
            ' and dataType 0 switch off both filters in
            ' InsertNewReportSummaryCreateDateFromBatchID.
            strSQL = "create table ReportSummaryCreateDate (ReportTypeID tinyint NOT NULL, ShopID int NOT NULL, SaleDate date, IsEndDay tinyint NOT NULL DEFAULT '0', PRIMARY KEY (ReportTypeID, ShopID, SaleDate)) ENGINE = INNODB;"
            dbUtil.sqlExecute(strSQL, objCnn)
            InsertNewReportSummaryCreateDateFromBatchID(dbUtil, objCnn, 0, 0)
        End If

        isExists = POSUtilSQL.IsTableExist(dbUtil, objCnn, "ReportSummaryForReCreateSummary")
        If Not isExists Then

            ' ReCreateKey groups the shop and date pairs queued for regeneration. SaleIndex
            ' supports lookups by shop and date alone, without the key.
            strSQL = "create table ReportSummaryForReCreateSummary (ReCreateKey varchar(50) NULL DEFAULT '', ReportTypeID tinyint NOT NULL DEFAULT '0', ShopID int NOT NULL DEFAULT '0', SaleDate date, InsertDateTime datetime, PRIMARY KEY (ReCreateKey, ReportTypeID, ShopID, SaleDate), INDEX SaleIndex(ShopID, SaleDate)) ENGINE = INNODB;"
            dbUtil.sqlExecute(strSQL, objCnn)
        End If
    End Sub

    Public Shared Function CheckAndInsertSummaryReportType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dtReportSummary As DataTable, ByVal reportType As Integer, ByVal reportSummaryName As String, ByVal description As String) As Integer
        ' dtReportSummary must already hold the ReportTypeID column, for example from
        ' ListReportSummaryReportType. An existing type is left unchanged, so its name and
        ' description are never updated here.
        Dim rows() As DataRow = dtReportSummary.Select("ReportTypeID = " & reportType)
        Dim strSQL As String

        ' isGen is never assigned, so a newly inserted type always starts with IsGenerate 0. The
        ' function always returns 0, whether or not it inserted a row.
        Dim isGen As Integer
        If rows.Length = 0 Then
            strSQL = "INSERT INTO ReportSummarySettingReportType(ReportTypeID, SummaryName, IsGenerate, Description) VALUES(" & reportType & ", '" & ReplaceSuitableStringForSQL(reportSummaryName) & "', " & isGen & ", '" & ReplaceSuitableStringForSQL(description) & "'); "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If
        Return 0

    End Function

    ''' <summary>
    ''' startTime is placed into the SQL as it is, so it must already be a SQL expression or a
    ''' quoted literal. Status 1 with remark 'Start' marks an open batch, and
    ''' UpdateSuccessReportBatchLog later sets it to 2.
    ''' </summary>
    Public Shared Function InsertNewReportBatchLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startTime As String) As Integer
        Dim strSQL As String = "INSERT INTO ReportBatchLog (TypeID,Status,Remark,StartTime) VALUES (1,1,'Start'," & startTime & ")"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The new BatchID is read back from this connection's own insert, so batches that
        ' other stations open at the same time do not get mixed up.
        strSQL = "Select LAST_INSERT_ID() As MaxID"
        Dim dtReportBatchID As DataTable = dbUtil.List(strSQL, objCnn)

        ' If the ID query returns no row, 1 is returned as the batch ID.
        If dtReportBatchID.Rows.Count = 0 Then
            Return 1
        Else
            Return CInt(dtReportBatchID.Rows(0)("MaxID"))
        End If
    End Function

    ''' <summary>
    ''' Returns the result of sqlExecute for the update, normally the number of rows changed. The
    ''' row stays at status 1 until this method is called for it.
    ''' </summary>
    Public Shared Function UpdateSuccessReportBatchLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchID As Integer, ByVal endTime As String) As Integer
        Dim strSQL As String = "Update ReportBatchLog Set Status = 2, Remark = 'Success', EndTime = " & endTime & " Where BatchID = " & batchID
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    Public Shared Function InsertNewReportLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchID As Integer, ByVal reportType As Integer, ByVal status As Integer, ByVal remark As String, ByVal startTime As String, ByVal logDateTime As String, ByVal startDate As String, ByVal endDate As String) As Integer
        ' EndTime stays NULL until UpdateReportLog fills it. startDate and endDate are also stored
        ' here, and they define the range that InsertNewReportSummaryCreateDateFromBatchID later
        ' joins on.
        Dim strSQL As String = "INSERT INTO ReportLog (BatchID,DataType,Status,Remark,StartTime,EndTime,LogDateTime, ReportCalculateStartDate, ReportCalculateEndDate) VALUES (" & batchID & ", " & reportType & ", " & status & ", '" & ReplaceSuitableStringForSQL(remark) & "', " & startTime & ", NULL, " & logDateTime & ", " & startDate & ", " & endDate & ")"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Removes this type's created-date marks for every shop in the range, so those dates count
        ' as not created until a status-2 update marks them again. The return value comes from
        ' this delete, not from the insert.
        strSQL = "Delete From ReportSummaryCreateDate Where ReportTypeID = " & reportType & " AND SaleDate >= " & startDate & " AND SaleDate <= " & endDate
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    Public Shared Function UpdateReportLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchID As Integer, ByVal reportType As Integer, ByVal status As Integer, ByVal remark As String, ByVal endTime As String, ByVal logDateTime As String) As Integer
        ' The row is found by batch and type, so each type should be logged once per batch.
        ' Otherwise every matching row is updated.
        Dim strSQL As String = "Update ReportLog Set EndTime = " & endTime & ", Status = " & status & ", Remark = '" & ReplaceSuitableStringForSQL(remark) & "', LogDateTime = " & logDateTime & " Where BatchID = " & batchID & " AND DataType = " & reportType
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Only status 2 (success) rebuilds the marks, and only for this batch and type. Any other
        ' status leaves the dates unmarked after InsertNewReportLog cleared them.
        If status = 2 Then
            InsertNewReportSummaryCreateDateFromBatchID(dbUtil, objCnn, batchID, reportType)
        End If

        Return 0
    End Function

    Public Shared Function InsertNewReportBatchShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchID As Integer, ByVal groupOfShopID As String) As Integer
        ' The batch's shop list is replaced, not added to, so calling this twice leaves only the
        ' second list.
        Dim strSQL As String = "Delete From ReportBatchShop Where BatchID = " & batchID
        dbUtil.sqlExecute(strSQL, objCnn)

        ' groupOfShopID is a comma-separated ID list such as "3,7". IDs with no row in
        ' ProductLevel are dropped by the SELECT.
        strSQL = "INSERT INTO ReportBatchShop (BatchID, ShopID) Select " & batchID & ", ProductLevelID From ProductLevel Where ProductLevelID IN (" & groupOfShopID & ") "
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    Public Shared Function GetReportSummarySetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select * From ReportSummarySetting "
        Dim dtbReportSummarySetting As DataTable = dbUtil.List(strSQL, objCnn)

        Return dtbReportSummarySetting
    End Function

    ''' <summary>
    ''' Each successful ReportLog row is joined to every SessionEndDayDetail row whose SessionDate
    ''' falls inside its calculated range, for all shops. The LEFT JOIN with IS NULL skips pairs
    ''' already marked, so the insert does not break the primary key. For example, a range of two
    ''' session dates for three shops adds up to 6 marks, and each mark copies IsEndDay.
    ''' </summary>
    Public Shared Function InsertNewReportSummaryCreateDateFromBatchID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal batchID As Integer, ByVal dataType As Integer) As Integer
        Dim strSQL As String = "Insert INTO ReportSummaryCreateDate(ReportTypeID, ShopID, SaleDate, IsEndDay) Select Distinct r.DataType, s.ProductLevelID, s.SessionDate, s.IsEndDay From ReportLog r INNER JOIN SessionEndDayDetail s ON s.SessionDate >= r.ReportCalculateStartDate AND s.SessionDate <= r.ReportCalculateEndDate " & _
            " LEFT OUTER JOIN ReportSummaryCreateDate rc ON r.DataType = rc.ReportTypeID AND rc.ShopID = s.ProductLevelID AND  rc.SaleDate = s.SessionDate Where rc.ReportTypeID IS NULL AND r.Status = 2 "

        ' A value of 0 for batchID or dataType leaves that filter off.
        If batchID > 0 Then
            strSQL &= " AND r.BatchID = " & batchID
        End If
        If dataType > 0 Then
            strSQL &= " AND r.DataType = " & dataType
        End If

        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Works like the batch version, but takes shop and date pairs from the re-create queue for one
    ''' key. It matches each pair exactly to SessionEndDayDetail instead of using a date range.
    ''' </summary>
    Private Shared Function InsertNewReportSummaryCreateDateFromReportKey(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKey As String) As Integer
        Dim strSQL As String = "Insert INTO ReportSummaryCreateDate(ReportTypeID, ShopID, SaleDate, IsEndDay) Select Distinct r.ReportTypeID, s.ProductLevelID, s.SessionDate, s.IsEndDay From ReportSummaryForReCreateSummary r INNER JOIN SessionEndDayDetail s ON s.SessionDate = r.SaleDate AND s.ProductLevelID = r.ShopID " & _
            " LEFT OUTER JOIN ReportSummaryCreateDate rc ON r.ReportTypeID = rc.ReportTypeID AND rc.ShopID = s.ProductLevelID AND  rc.SaleDate = s.SessionDate Where rc.ReportTypeID IS NULL AND r.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKey) & "' "

        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    Public Shared Function ResetStartAndEndDateInReportSummarySetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        ' Clears the date range on every settings row and leaves NoDayForCreateReport unchanged.
        Dim strSQL As String = "Update ReportSummarySetting Set CreateReportStartDate = NULL, CreateReportEndDate = NULL "
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    Public Shared Function ListReportSummaryReportType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select * From ReportSummarySettingReportType Order By ReportTypeID "
        Dim dtbReportSummaryReportType As DataTable = dbUtil.List(strSQL, objCnn)

        Return dtbReportSummaryReportType
    End Function

    ''' <summary>
    ''' reportType is a comma-separated list such as "1,3,5", so one call sets IsGenerate for
    ''' several types.
    ''' </summary>
    Public Shared Function UpdateIsGenDataForReportSummaryReportType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isGenData As Integer, ByVal reportType As String) As Integer
        Dim strSQL As String = "Update ReportSummarySettingReportType Set IsGenerate = " & isGenData & " Where ReportTypeID IN (" & reportType & ") "
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function


    Public Shared Function UpdateNoDayForCreateReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal noDayForCreateReport As Integer) As Integer
        ' An empty settings table first gets a row with 0, so the UPDATE below always has a row to
        ' change.
        Dim dtbReportSummarySetting As DataTable = GetReportSummarySetting(dbUtil, objCnn)
        Dim strSQL As String
        If dtbReportSummarySetting.Rows.Count = 0 Then
            strSQL = "Insert INTO ReportSummarySetting(NoDayForCreateReport) VALUES(0) "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        strSQL = "Update ReportSummarySetting Set NoDayForCreateReport = " & noDayForCreateReport
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function


    Public Shared Sub PreGenSummaryDataProcessToDatabase(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal genReportType As Integer, ByVal startDate As Date, ByVal endDate As Date)
        ' Generators receive the dates as formatted MySQL date literals. Only the export
        ' calculation below uses the original Date values.
        Dim strStartDate As String = FormatDateForMySQL(startDate)
        Dim strEndDate As String = FormatDateForMySQL(endDate)

        ' A type number with no matching case, or with a case that makes no call, returns without
        ' doing anything.
        Select Case genReportType
            Case REPORTTYPE_SUMMARYDATA
                GenSummaryData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SUMMARYTRAN
                GenSummaryTranData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_PAYMENTDATA
                GenSummaryPaymentData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_PROMOTIONDATA
                GenSummaryPromotionData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_HOURLYDATA
                GenSummaryHourlyData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SUMMARYPROMOTION
                GenSummaryPromotionReport(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_PAYMENTJALDETRO
                GenSummaryPaymentDataJaldetro(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SESSIONSUMMARY
                GenSessionSummary(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SUSHISALEFINAL
                GenSushiSaleFinal(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SALEHOURLYDATA
                GenSummary_SaleHourlyProduct(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SALEMODEDATA
                GenSummary_TranSaleModeReport(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_STOCKDATA
                GenSummary_ProductReport_StockOnly(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SALEMIX
            Case REPORTTYPE_KDSPROCESSDATA
                GenSummary_KDSOrderProcessData(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)

            Case REPORTTYPE_DUMMTRANSANDPAYMENTDATA
                GenSummary_DummyTranAndDummyTranPayment(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_PRODUCTREPORT_SALENONSALE
                GenSummary_ProductReport_CombineSaleNonSale(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SALESUMMARYFROMORDERDETAIL
                GenSummary_SaleSummaryFromOrderDetail(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_SUMMARYDATABYSALEMODE
                GenSummary_DataBySaleModeReport(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
            Case REPORTTYPE_CALCULATESALEDATAFOREXPORT
                ' An empty key calculates over the whole date range. Otherwise only the data
                ' queued under the key is used. strOutput receives text from either call, but it
                ' is not used here.
                Dim strOutput As String = ""
                If reportKeyForPrepareData = "" Then
                    CalculateDataForExportForAllDay(dbUtil, objCnn, startDate, endDate, -1, strOutput)
                Else
                    CalculateSaleDataForExportForReportKeyFromPreGenData(dbUtil, objCnn, reportKeyForPrepareData, strOutput)
                End If
            Case REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT
                GenSummaryProductInFlexibleSetReport(dbUtil, objCnn, reportKeyForPrepareData, strStartDate, strEndDate)
        End Select
    End Sub

    Private Shared Sub DeleteDataInPreGenSummaryTableFromReportKey(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal reportType As Integer, ByVal saleDateColumnName As String, ByVal shopIDColumnName As String, ByVal ParamArray deleteFromSummaryTable() As String)
        Dim dtbSaleDateAndShop As DataTable
        Dim strShopIDList As String

        ' Type REPORTTYPE_SUSHISALEFINAL joins ProductLevel so its rows can be deleted by quoted
        ' ProductLevelCode values such as 'A1','B2'. MarkShopID stays numeric because the mark
        ' table always stores shop IDs.
        Select Case reportType
            Case REPORTTYPE_SUSHISALEFINAL
                ' This type deletes its rows by quoted ProductLevelCode values, such as 'A1','B2'.
                ' Every other type, and the created-date marks of all, delete by numeric shop IDs, such as 3,7.
                Dim strSQL As String = "Select SaleDate, Group_Concat('''', pl.ProductLevelCode, '''') as DelShopID, Group_Concat(Convert(r.ShopID, char(10))) as MarkShopID From ReportSummaryForReCreateSummary r, ProductLevel pl Where r.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) _
                    & "' AND r.ReportTypeID = " & reportType & " AND  r.ShopID = pl.ProductLevelID Group By SaleDate "
                dtbSaleDateAndShop = dbUtil.List(strSQL, objCnn)
            Case Else
                ' Both columns hold the same numeric list, for example "3,7" for shops 3 and 7
                ' queued on one date.
                Dim strSQL As String = "Select SaleDate, Group_Concat(Convert(ShopID, char(10))) as DelShopID, Group_Concat(Convert(ShopID, char(10))) as MarkShopID From ReportSummaryForReCreateSummary Where ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) _
                     & "' AND ReportTypeID = " & reportType & " Group By SaleDate "

                dtbSaleDateAndShop = dbUtil.List(strSQL, objCnn)
        End Select
        ' Each row is one SaleDate. If nothing is queued for this key and type, no table is
        ' touched.
        For i As Integer = 0 To dtbSaleDateAndShop.Rows.Count - 1
            strShopIDList = dtbSaleDateAndShop.Rows(i)("DelShopID").ToString
            For j As Integer = 0 To deleteFromSummaryTable.Length - 1
                Dim strSQL As String
                ' Every listed table must have the given date and shop columns.
                ' Summary_ProductReportAll is cleared for the whole date, with no shop filter.
                If deleteFromSummaryTable(j) <> "Summary_ProductReportAll" Then
                    strSQL = "Delete From " & deleteFromSummaryTable(j) & " Where " & saleDateColumnName & " = " & FormatDateForMySQL(CDate(dtbSaleDateAndShop.Rows(i)("SaleDate"))) & " AND " & shopIDColumnName & " IN (" & strShopIDList & ") "
                Else
                    strSQL = "Delete From " & deleteFromSummaryTable(j) & " Where " & saleDateColumnName & " = " & FormatDateForMySQL(CDate(dtbSaleDateAndShop.Rows(i)("SaleDate")))
                End If
                dbUtil.sqlExecute(strSQL, objCnn)
            Next

            ' After the summary tables, the created-date marks for the same date and shops are
            ' removed, so those dates show as not created until they are marked again.
            Dim strSQL1 As String = "Delete From ReportSummaryCreateDate Where ReportTypeID = " & reportType & " AND SaleDate = " & FormatDateForMySQL(CDate(dtbSaleDateAndShop.Rows(i)("SaleDate"))) & " AND " _
                & " ShopID IN (" & dtbSaleDateAndShop.Rows(i)("MarkShopID") & ") "
            dbUtil.sqlExecute(strSQL1, objCnn)
        Next
    End Sub

End Class
