Imports POSMySQL.POSControl

Imports MySql.Data.MySqlClient
Imports MySql.Data

Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class PreGenSQL

    ''' <summary>
    ''' Rebuilds Summary_SaleHourlyProduct, which holds product sales totals per shop, sale date and
    ''' opening hour, with product, department, group and sale-mode details. It has two modes. With
    ''' a report key it regenerates only the shop and date pairs staged under that key for
    ''' REPORTTYPE_SALEHOURLYDATA. With no key it regenerates every sale date in the optional
    ''' StartDate to endDate range. Date arguments must be SQL date literals or empty.
    ''' </summary>
    Public Shared Function GenSummary_SaleHourlyProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal endDate As String) As Boolean

        Dim sCriteria As String
        Dim strSQL As String
        Dim xDate As Date
        Dim dtSaleDateList As DataTable
        'this part is for summary_saleHourlyProduct
        dbUtil.sqlExecute("drop view if exists Summary_SaleHourlyProduct", objCnn)

        ' SHOW TABLE STATUS lists views as well as tables. Because any same-named view was dropped
        ' just before, zero rows here means the table itself is missing and must be created.
        strSQL = "SHOW TABLE STATUS WHERE NAME='Summary_SaleHourlyProduct'"
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            strSQL = "Create Table Summary_SaleHourlyProduct " & _
                "(Hourly int, " & _
                "SaleDate datetime, " & _
                "ShopID int, " & _
                "ShopCode varchar(20), " & _
                "ShopName varchar(100), " & _
                "ProductLinkID int, " & _
                "TransactionStatusID tinyint, " & _
                "OtherFoodName varchar(200), " & _
                "OrderStatusID tinyint, " & _
                "ProductSetType smallint, " & _
                "VATType tinyint, " & _
                "DocType smallint, " & _
                "ProductID int, " & _
                "ProductCode varchar(20), " & _
                "ProductBarCode varchar(20), " & _
                "ProductName varchar(200), " & _
                "ProductName1 varchar(200), " & _
                "ProductDesp varchar(255), " & _
                "ProductDeptName varchar(100), " & _
                "ProductGroupName varchar(100), " & _
                "ProductGroupCode varchar(20), " & _
                "ProductDeptCode varchar(20), " & _
                "GroupOrdering int," & _
                "DeptOrdering int, " & _
                "SaleMode tinyint, " & _
                "SaleModeName varchar(100), " & _
                "PositionPrefix varchar(20), " & _
                "PrefixText varchar(20), " & _
                "Amount decimal(18,4)," & _
                "TotalPrice decimal(18,4)," & _
                "TotalRetailPrice decimal(18,4)," & _
                "SalePrice decimal(18,4)) " & _
                "ENGINE = InnoDB"
            Call dbUtil.sqlExecute(strSQL, objCnn)
            ' On a newly created table the date bounds are cleared, so in no-key mode every sale
            ' date in OrderTransaction is summarised.
            StartDate = ""
            endDate = ""
        Else
            ' Engine comes from the SHOW TABLE STATUS row. An existing table on another engine is
            ' converted to InnoDB so it matches the definition above.
            If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_SaleHourlyProduct Engine = 'INNODB'", objCnn)
            End If
        End If


        ' Any exception from adding the two indexes is discarded, so repeat runs continue even
        ' when these statements fail.
        Try
            dbUtil.sqlExecute("alter table `Summary_SaleHourlyProduct` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_SaleHourlyProduct` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        ' sCriteria stays empty when both bounds are empty, meaning no date limit. With both set,
        ' it becomes " AND a.SaleDate >= x AND a.SaleDate <= y".
        sCriteria = ""
        If StartDate <> "" Then sCriteria = sCriteria & " AND a.SaleDate >= " & StartDate
        If endDate <> "" Then sCriteria = sCriteria & " AND a.SaleDate <= " & endDate

        ' With a key, clearing is delegated to DeleteDataInPreGenSummaryTableFromReportKey, which
        ' receives the report type, the date and shop column names and the table list, and the
        ' date bounds are not used. Without a key, all rows in the date range are deleted
        ' directly. "0=0" lets sCriteria be appended even when it is empty.
        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SALEHOURLYDATA, "SaleDate", "ShopID", New String() {"Summary_SaleHourlyProduct"})
        Else
            strSQL = "Delete a From Summary_SaleHourlyProduct a Where 0=0 " & sCriteria
            Call dbUtil.sqlExecute(strSQL, objCnn)
        End If

        strSQL = "Create Table Summary_SaleHourlyProduct " & _
           "(Hourly int, " & _
           "SaleDate datetime, " & _
           "ShopID int, " & _
           "ShopCode varchar(20), " & _
           "ShopName varchar(100), " & _
           "ProductLinkID int, " & _
           "TransactionStatusID tinyint, " & _
           "OtherFoodName varchar(200), " & _
           "OrderStatusID tinyint, " & _
           "ProductSetType smallint, " & _
           "VATType tinyint, " & _
           "DocType smallint, " & _
           "ProductID int, " & _
           "ProductCode varchar(20), " & _
           "ProductBarCode varchar(20), " & _
           "ProductName varchar(200), " & _
           "ProductName1 varchar(200), " & _
           "ProductDesp varchar(255), " & _
           "ProductDeptName varchar(100), " & _
           "ProductGroupName varchar(100), " & _
           "ProductGroupCode varchar(20), " & _
           "ProductDeptCode varchar(20), " & _
           "GroupOrdering int," & _
           "DeptOrdering int, " & _
           "SaleMode tinyint, " & _
           "SaleModeName varchar(100), " & _
           "PositionPrefix varchar(20), " & _
           "PrefixText varchar(20), " & _
           "Amount decimal(18,4)," & _
           "TotalPrice decimal(18,4)," & _
           "TotalRetailPrice decimal(18,4)," & _
           "SalePrice decimal(18,4)) " & _
           "ENGINE = InnoDB"


        Dim strJoinTableForReCreateSummary As String
        Dim strForReCreateSummary As String
        ' In key mode the INNER JOIN with the staging table limits transactions to the staged shop
        ' and date pairs. The extra conditions pick only this key's rows for this report type.
        If reportKeyForPrepareData <> "" Then
            strJoinTableForReCreateSummary = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                                    " rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            strForReCreateSummary = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                    " rc.ReportTypeID = " & REPORTTYPE_SALEHOURLYDATA & " "
            ' Key mode loops over the staged dates. No-key mode loops over the sale dates found in
            ' OrderTransaction within sCriteria.
            strSQL = "Select Distinct SaleDate From ReportSummaryForReCreateSummary " & _
                     "Where ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                     " ReportTypeID = " & REPORTTYPE_SALEHOURLYDATA & " "
        Else
            strJoinTableForReCreateSummary = " "
            strForReCreateSummary = " "
            strSQL = "Select Distinct SaleDate From OrderTransaction a Where 0=0 " & sCriteria
        End If

        dtSaleDateList = dbUtil.List(strSQL, objCnn)
        ' One INSERT per sale date keeps each aggregation to a single day. Data already removed
        ' for that day is re-added here.
        For i As Integer = 0 To dtSaleDateList.Rows.Count - 1
            xDate = dtSaleDateList.Rows(i).Item("SaleDate")
            Dim SaleDate As String
            SaleDate = FormatDateForMySQL(xDate)
            ' Rows are grouped by shop, date, hour of OpenTime, product, linked product, sale mode
            ' and transaction attributes. Only receipted transactions (ReceiptID > 0) with
            ' TransactionStatusID 2 or 11 count, and ProductSetType -1, -3, 14 and 16 are left
            ' out. For TotalRetailPrice, a line with ProductSetType 0 or above adds
            ' c.TotalRetailPrice, a line with -4 adds c.SalePrice, and any other type adds 0. For
            ' example, lines of 50 (type 0) and 20 (type -4) give 70.
            strSQL = "INSERT INTO Summary_SaleHourlyProduct" & _
                     "(Hourly, SaleDate, ShopID, ShopCode, ShopName, ProductLinkID, " & _
                     "TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, " & _
                     "VATType, DocType, " & _
                     "ProductID, ProductCode, ProductBarCode, ProductName, ProductName1, ProductDesp, " & _
                     "ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, " & _
                     "GroupOrdering, DeptOrdering, " & _
                     "SaleMode, SaleModeName, PositionPrefix, PrefixText, " & _
                     "Amount, TotalPrice, TotalRetailPrice, SalePrice) " & _
                     "SELECT HOUR(a.OpenTime) As Hourly, a.SaleDate, a.ShopID, pl.ProductLevelCode As ShopCode, pl.ProductLevelName As ShopName, " & _
                     "ld.ProductID As ProductLinkID, a.TransactionStatusID, b.OtherFoodName, b.OrderStatusID, " & _
                     "b.ProductSetType, b.VATType, a.DocType, " & _
                     "p.ProductID, p.ProductCode, p.ProductBarCode, p.ProductName, p.ProductName1, p.ProductDesp, " & _
                     "pd.ProductDeptName, pg.ProductGroupName, pg.ProductGroupCode, pd.ProductDeptCode, " & _
                     "g1.GroupOrdering, d1.DeptOrdering, " & _
                     "b.SaleMode, sm.SaleModeName, sm.PositionPrefix, sm.PrefixText, " & _
                     "SUM(b.Amount) AS Amount, SUM(c.TotalPrice) As TotalPrice, SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " & _
                     "SUM(SalePrice) AS SalePrice " & _
                    "FROM OrderTransaction a " & _
                    strJoinTableForReCreateSummary & _
                    " INNER JOIN orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  " & _
                    "INNER JOIN OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID  " & _
                    "LEFT OUTER JOIN Products p ON b.ProductID=p.ProductID LEFT OUTER JOIN ProductDept pd " & _
                        "ON p.ProductDeptID=pd.ProductDeptID  " & _
                    "LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                    "LEFT OUTER JOIN DummyGroupOrdering g1 on pg.ProductGroupCode=g1.ProductGroupCode  " & _
                    "LEFT OUTER JOIN DummyDeptOrdering d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
                    "LEFT OUTER JOIN SaleMode sm ON b.SaleMode=sm.SaleModeID  " & _
                    "LEFT OUTER JOIN OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID  " & _
                    "LEFT OUTER JOIN ProductLevel pl ON a.ShopID=pl.ProductLevelID " & _
                    "WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID IN (2,11) " & _
                    "AND a.SaleDate = " & SaleDate & strForReCreateSummary & _
                    " GROUP BY ld.ProductID,a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType," & _
                    " a.DocType, p.ProductID,  p.ProductCode,p.ProductName,p.ProductName1,p.ProductDesp, pd.ProductDeptName," & _
                    "pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode," & _
                     "  b.SaleMode,sm.SaleModeName,sm.PositionPrefix,sm.PrefixText,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName," & _
                    "HOUR(a.OpenTime),a.SaleDate "
            dbUtil.sqlExecute(strSQL, objCnn)
        Next
        ' Returns True whenever no exception occurs. SQL errors propagate only if dbUtil throws
        ' them.
        Return True

    End Function

    ''' <summary>
    ''' Rebuilds Summary_TranSaleModeReport, which holds bill-level totals grouped by shop, sale
    ''' date, document type, transaction status and sale mode, taken from OrderTransaction alone. It
    ''' uses the same key or date-range modes as GenSummary_SaleHourlyProduct, but sends a single
    ''' INSERT instead of one per date.
    ''' </summary>
    Public Shared Function GenSummary_TranSaleModeReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim sCriteria As String

        dbUtil.sqlExecute("drop view if exists Summary_TranSaleModeReport", objCnn)

        Dim strSQL As String
        strSQL = "SHOW TABLE STATUS WHERE NAME='Summary_TranSaleModeReport'"
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            strSQL = "Create Table Summary_TranSaleModeReport " & _
                "(SaleMode tinyint, " & _
                "SaleModeName varchar(100)," & _
                "ShopID int," & _
                "ShopCode varchar(20)," & _
                "ShopName varchar(100), " & _
                "ShopOrdering int, " & _
                "SaleDate datetime, " & _
                "DocType smallint, " & _
                "TransactionStatusID tinyint, " & _
                "TotalBill int, " & _
                "TotalCustomer int, " & _
                "TransactionVATable decimal(18,4), " & _
                "TransactionVAT decimal(18,4), " & _
                "TransactionExcludeVAT decimal(18,4)," & _
                "ServiceCharge decimal(18,4), " & _
                "ServiceChargeVAT decimal(18,4), " & _
                "TransactionExemptVAT decimal(18,4), " & _
                "ReceiptTotalAmount decimal(18,4), " & _
                "TotalDiscount decimal(18,4), " & _
                "SalePrice decimal(18,4), " & _
                "TotalRetailPrice decimal(18,4), " & _
                "OtherIncome decimal(18,4), " & _
                "OtherIncomeVAT decimal(18,4)) " & _
                "ENGINE = InnoDB "
            Call dbUtil.sqlExecute(strSQL, objCnn)
            ' A newly created table clears the bounds, so no-key mode then summarises all
            ' receipted transactions.
            StartDate = ""
            EndDate = ""
        Else
            If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_TranSaleModeReport Engine = 'INNODB'", objCnn)
            End If
        End If

        ' Tables created before TransactionExemptVAT existed get the column with default 0, so the
        ' INSERT's column list always matches.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "Summary_TranSaleModeReport", "TransactionExemptVAT") = False Then
            dbUtil.sqlExecute("ALTER Table Summary_TranSaleModeReport Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
        End If

        ' Any exception from adding the two indexes is discarded, so repeat runs continue even
        ' when these statements fail.
        Try
            dbUtil.sqlExecute("alter table `Summary_TranSaleModeReport` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_TranSaleModeReport` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        sCriteria = ""
        If StartDate <> "" Then sCriteria = sCriteria & " AND a.SaleDate >= " & StartDate
        If EndDate <> "" Then sCriteria = sCriteria & " AND a.SaleDate <= " & EndDate

        ' With a key, clearing is delegated to DeleteDataInPreGenSummaryTableFromReportKey with
        ' REPORTTYPE_SALEMODEDATA and the date and shop column names. Without a key, rows within
        ' the date bounds are deleted.
        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SALEMODEDATA, "SaleDate", "ShopID", New String() {"Summary_TranSaleModeReport"})
        Else
            strSQL = "Delete a From Summary_TranSaleModeReport a Where 0=0 " & sCriteria
            Call dbUtil.sqlExecute(strSQL, objCnn)
        End If
        Dim strJoinTableForReCreateSummary As String
        Dim strForReCreateSummary As String
        If reportKeyForPrepareData <> "" Then
            strJoinTableForReCreateSummary = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                                  "rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            strForReCreateSummary = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                    " rc.ReportTypeID = " & REPORTTYPE_SALEMODEDATA & " "

        Else
            strJoinTableForReCreateSummary = " "
            ' In no-key mode the date criteria go straight into the INSERT's WHERE clause. In key
            ' mode the date range is ignored and the staging join alone decides the rows.
            strForReCreateSummary = " " & sCriteria
        End If

        Dim strFieldExemptVAT As String = ""
        ' If OrderTransaction lacks TransactionExemptVAT, a constant 0 is selected instead, so the
        ' same INSERT works against either schema.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "OrderTransaction", "TransactionExemptVAT") Then
            strFieldExemptVAT = strFieldExemptVAT & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
        Else
            strFieldExemptVAT = strFieldExemptVAT & ", 0 as TransactionExemptVAT "
        End If

        ' TotalBill counts distinct (TransactionID, ComputerID) pairs, so equal transaction IDs
        ' from different computers count as separate bills. SalePrice is retail minus receipt
        ' discount. For example, a retail price of 100 with a discount of 15 adds 85.
        strSQL = "INSERT INTO Summary_TranSaleModeReport" & _
                 "(SaleMode, SaleModeName, ShopID, ShopCode, ShopName, ShopOrdering, SaleDate, Doctype, TransactionStatusID," & _
                 " TotalBill, totalCustomer, TransactionVATable, TransactionVAT, TransactionExcludeVAT," & _
                 " ServiceCharge, ServiceChargeVAT, ReceiptTotalAmount,TotalDiscount, SalePrice, TotalRetailPrice, OtherIncome," & _
                 " OtherIncomeVAT, TransactionExemptVAT)" & _
                 " Select a.SaleMode, s.SaleModeName, a.ShopID, pl.ProductLevelCode As ShopCode, pl.ProductLevelName As ShopName, pl.ProductLevelOrder As ShopOrdering, " & _
                 " a.SaleDate, a.DocType, a.TransactionStatusID, Count(distinct a.TransactionID," & _
                 "a.ComputerID) AS TotalBill, SUM(a.NoCustomer) AS TotalCustomer, " & _
                 " SUM(a.TransactionVATable) AS TransactionVATable, SUM(a.TransactionVAT) AS TransactionVAT, SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, " & _
                 " SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT, SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount, " & _
                 " SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(a.ReceiptProductRetailPrice-a.ReceiptDiscount) AS SalePrice, " & _
                 " SUM(a.ReceiptProductRetailPrice) As TotalRetailPrice, SUM(a.OtherIncome) As OtherIncome, " & _
                 " SUM(a.OtherIncomeVAT) As OtherIncomeVAT " & strFieldExemptVAT & _
                 "FROM OrderTransaction a " & _
                 strJoinTableForReCreateSummary & _
                 " LEFT OUTER JOIN ProductLevel pl ON a.ShopID = pl.ProductLevelID " & _
                 " LEFT OUTER JOIN SaleMode s ON a.SaleMode = s.SaleModeID " & _
                "Where a.ReceiptID > 0 " & strForReCreateSummary & _
                " Group By a.ShopID, pl.ProductLevelCode, pl.ProductLevelName, pl.ProductLevelOrder, a.SaleDate, a.DocType, " & _
                " a.TransactionStatusID, a.SaleMode,s.SaleModeName "
        ' Returns True only when sqlExecute returns a non-zero value for the INSERT.
        Return dbUtil.sqlExecute(strSQL, objCnn) <> 0
    End Function

End Class
