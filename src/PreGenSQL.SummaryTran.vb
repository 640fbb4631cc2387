Imports System.data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction

Partial Public Class PreGenSQL
    
#Region "SummaryReportData"


    ''' <summary>
    ''' Rebuilds the per-shop transaction summary in this order: schema checks, then the optional
    ''' export build, then the delete, then one grouped insert from OrderTransaction. It always
    ''' returns True, since no path returns anything else.
    ''' </summary>
    Public Shared Function GenSummaryTranData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                               ByVal reportKeyForPrepareData As String, _
                                               ByVal StartDate As String, _
                                               ByVal EndDate As String) As Boolean

        Dim sqlStr As String

        ' This reads the same program property as the product summary. A stored 1 adds the six
        ' Sale_ columns and the export join to the insert.
        Dim IsExportData As Boolean = GetProgramPropertyValueInDB(dbUtil, objCnn, 9, 1, 5, 0) = 1


        Dim wDate As String

        wDate = ""
        ' StartDate and EndDate are pasted in as they are, so they must already be quoted MySQL
        ' date literals. An empty value drops that bound.
        If StartDate <> "" Then
            wDate = wDate & " AND a.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            wDate = wDate & " AND a.SaleDate <= " & EndDate
        End If

        'Create TempTable for both Branch and Day
        dbUtil.sqlExecute("drop view if exists Summary_TranReport", objCnn)
        Dim fieldExist As Boolean
        ' fieldExist is reused for three different checks, so each use reads only the check made
        ' just before it.
        fieldExist = IsFieldNameExist(dbUtil, objCnn, "OrderTransaction", "ReceiptProductRetailPrice")
        Dim SalePriceStr As String
        Dim TotalRetailPriceStr As String
        If fieldExist = True Then
            ' When OrderTransaction has ReceiptProductRetailPrice, prices come from it directly.
            ' For example, retail 100 and discount 10 give SalePrice 90 and TotalRetailPrice 100.
            SalePriceStr = "a.ReceiptProductRetailPrice-a.ReceiptDiscount"
            TotalRetailPriceStr = "a.ReceiptProductRetailPrice"
        Else
            ' Otherwise SalePrice is the receipt total minus service charge, its VAT and excluded
            ' VAT, and TotalRetailPrice adds the discount back. For example, 120 - 10 - 0.7 - 0 =
            ' 109.3, and with discount 5 the retail total is 114.3.
            SalePriceStr = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT"
            TotalRetailPriceStr = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT+a.ReceiptDiscount"
        End If


        Dim OtherIncomeFieldStrForInsert As String
        Dim OtherIncomeFieldStrForSelect As String
        Dim OtherIncomeFieldStrForCreate As String
        OtherIncomeFieldStrForInsert = ""
        OtherIncomeFieldStrForSelect = ""
        OtherIncomeFieldStrForCreate = ""

        ' This check is on a table, not a field. When the table exists, OtherIncome and
        ' OtherIncomeVAT are summed from OrderTransaction columns. The create string applies only
        ' when the summary table is made below; no ALTER adds these columns to an existing table
        ' here.
        fieldExist = IsTableExist(dbUtil, objCnn, "ordertransactionotherincomedetail")

        If fieldExist = True Then
            OtherIncomeFieldStrForSelect = ",SUM(a.OtherIncome) As OtherIncome,SUM(a.OtherIncomeVAT) As OtherIncomeVAT"
            OtherIncomeFieldStrForCreate = ",OtherIncome decimal(18,4),OtherIncomeVAT decimal(18,4)"
            OtherIncomeFieldStrForInsert = ",OtherIncome, OtherIncomeVAT "
        End If

        Dim objList As DataTable
        sqlStr = "SHOW TABLE STATUS WHERE NAME='Summary_TranReport'"
        objList = dbUtil.List(sqlStr, objCnn)
        If objList.Rows.Count = 0 Then
            sqlStr = "create table if not exists Summary_TranReport (ShopID int, ShopCode varchar(50), ShopName varchar(100), ShopOrdering int, SaleDate datetime, DocType int,TransactionStatusID tinyint,TotalBill int, TotalCustomer int, TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4), ReceiptTotalAmount decimal(18,4), TotalDiscount decimal(18,4), SalePrice decimal(18,4), TotalRetailPrice decimal(18,4)" & OtherIncomeFieldStrForCreate & ") ENGINE = InnoDB"
            dbUtil.sqlExecute(sqlStr, objCnn)           
        Else
            If UCase(objList.Rows(0).Item("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_TranReport Engine = 'INNODB'", objCnn)
            End If
        End If

        ' A table without TransactionExemptVAT gets it with default 0, since the insert below
        ' always names that column.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "Summary_TranReport", "TransactionExemptVAT") = False Then
            dbUtil.sqlExecute("ALTER Table Summary_TranReport Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
        End If

        fieldExist = POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "Summary_TranReport", "Sale_SalePriceBeforeVAT")

        ' The six Sale_ columns are added together when Sale_SalePriceBeforeVAT is missing. Unlike
        ' the product tables, there are no service charge columns here.
        If fieldExist = False Then
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_TranReport ADD Sale_DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
        End If

        ' Adding an index that already exists raises an error, and the empty Catch ignores it so a
        ' rerun continues.
        Try
            dbUtil.sqlExecute("alter table `Summary_TranReport` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_TranReport` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try

        If IsExportData = True Then
            ' The export builder shared with the product summary runs before the insert, which
            ' reads Export_Sale_OrderTransaction when the flag is on.
            CreateExportSaleTransactionForGenSummaryData(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate)
        End If

        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SUMMARYTRAN, _
                                                            "SaleDate", "ShopID", _
                                                            "Summary_TranReport")
        Else
            ' Without a key, the delete uses only the date bounds. With both dates empty, it
            ' clears the whole table.
            sqlStr = "Delete a From Summary_TranReport a Where 0=0 " & wDate
            dbUtil.sqlExecute(sqlStr, objCnn)
        End If

        Dim ReportTableAdding As String
        Dim ReportCriteria As String
        If reportKeyForPrepareData <> "" Then
            ' The queue table is joined by comma and its match conditions go in ReportCriteria.
            ' With a key, the date bounds are not used.
            ReportTableAdding = ", ReportSummaryForReCreateSummary rc "
            ReportCriteria = " AND rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' " & _
                "AND  rc.ReportTypeID = " & REPORTTYPE_SUMMARYTRAN
        Else
            ReportTableAdding = " "
            ReportCriteria = " " & wDate
        End If

        Dim TransactionExemptVATStr As String
        TransactionExemptVATStr = ""
        ' When OrderTransaction lacks the column, a constant 0 takes its place so the SELECT still
        ' lines up with the insert column list.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "OrderTransaction", "TransactionExemptVAT") = True Then
            TransactionExemptVATStr = TransactionExemptVATStr & ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
        Else
            TransactionExemptVATStr = TransactionExemptVATStr & ", 0 as TransactionExemptVAT "
        End If

        Dim SaleTransactionExportLine As String
        Dim SaleTransactionExportTableName As String
        Dim SaleTransactionExportCondition As String
        Dim tempSaleTransactionExportLine As String
        If IsExportData = True Then
            SaleTransactionExportLine = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT "
            SaleTransactionExportTableName = ", Export_Sale_OrderTransaction sod "
            ' The sale price parts are derived as retail minus discount. For example, retail
            ' before VAT 100 and discount before VAT 10 give Sale_SalePriceBeforeVAT 90.
            tempSaleTransactionExportLine = ", Sum(sod.TotalRetailPriceBeforeVAT) as Sale_TotalRetailPriceBeforeVAT, Sum(sod.TotalRetailPriceVAT) as Sale_TotalRetailPriceVAT, " & _
                    " Sum(sod.TotalRetailPriceBeforeVAT - sod.DiscountPriceBeforeVAT) as Sale_SalePriceBeforeVAT, " & _
                    " Sum(sod.TotalRetailPriceVAT - sod.DiscountPriceVAT) as Sale_SalePriceVAT, " & _
                    " Sum(sod.DiscountPriceBeforeVAT) as Sale_DiscountPriceBeforeVAT, Sum(sod.DiscountPriceVAT) as Sale_DiscountPriceVAT "
            ' The export table is matched by TransactionID and ComputerID in the WHERE clause, so
            ' with the flag on, a bill without an export row is left out.
            SaleTransactionExportCondition = " AND a.TransactionID = sod.TransactionID AND a.ComputerID = sod.ComputerID "
        Else
            SaleTransactionExportLine = ""
            SaleTransactionExportTableName = ""
            tempSaleTransactionExportLine = ""
            SaleTransactionExportCondition = ""
        End If

        ' The insert produces one row per shop, sale date, DocType and status. TotalBill counts
        ' distinct TransactionID and ComputerID pairs, so the same TransactionID from two
        ' computers counts as two bills. Only receipts with ReceiptID > 0 and a ProductLevel row
        ' for the shop are included. The OtherIncome columns come before TransactionExemptVAT in
        ' both lists.
        sqlStr = "insert into Summary_TranReport(ShopID, ShopCode, ShopName, ShopOrdering, SaleDate, DocType, TransactionStatusID, TotalBill, TotalCustomer, TransactionVATAble, TransactionVAT" & _
                 ", TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, ReceiptTotalAmount" & _
                 ", TotalDiscount, SalePrice, TotalRetailPrice" & OtherIncomeFieldStrForInsert & ", TransactionExemptVAT" & SaleTransactionExportLine & ") " & _
                 "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelOrder As ShopOrdering,a.SaleDate, a.DocType, " & _
                 "a.TransactionStatusID,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) AS TotalCustomer, " & _
                 "SUM(a.TransactionVATable) AS TransactionVATable,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, " & _
                 "SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(a.ReceiptTotalAmount) AS ReceiptTotalAmount, " & _
                 "SUM(a.ReceiptDiscount) AS TotalDiscount, " & _
                 "SUM(" & SalePriceStr & ") AS SalePrice," & _
                 "SUM(" & TotalRetailPriceStr & ") As TotalRetailPrice" & OtherIncomeFieldStrForSelect & TransactionExemptVATStr & tempSaleTransactionExportLine & " " & _
                 "FROM OrderTransaction a ,ProductLevel pl " & ReportTableAdding & SaleTransactionExportTableName & _
                 " Where a.ShopID=pl.ProductLevelID AND a.ReceiptID>0 " & ReportCriteria & SaleTransactionExportCondition & " Group By a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,a.SaleDate, a.DocType, a.TransactionStatusID "
        dbUtil.sqlExecute(sqlStr, objCnn)
        Return True
    End Function

#End Region

End Class
