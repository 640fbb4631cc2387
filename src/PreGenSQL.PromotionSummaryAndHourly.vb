Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class PreGenSQL

    ''' <summary>
    ''' Builds Summary_PromotionDiscountSummary, one row per shop, sale date, promotion and product.
    ''' There are three sources: promotion discount lines staged through a temporary table, status 5
    ''' lines discounted under PromotionNPriceID, and lines discounted under PromotionPriceID. Each
    ''' source is a separate INSERT ... SELECT into the same table, so one product can have several
    ''' rows for a promotion and day. Returns True whenever no exception escapes.
    ''' </summary>
    Public Shared Function GenSummaryPromotionReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        dbUtil.sqlExecute("drop view if exists Summary_PromotionDiscountSummary", objCnn)

        Dim strSQL As String = "SHOW TABLE STATUS WHERE NAME='Summary_PromotionDiscountSummary'"

        'Summary_PromotionDiscountSummary

        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        ' The create runs only when no table of that name is listed. A table that already exists
        ' is converted to InnoDB if it uses another engine.
        If dt.Rows.Count = 0 Then
            strSQL = "create table if not exists Summary_PromotionDiscountSummary " & _
                    "(ShopID int, SaleDate datetime, PromotionID int, ProductID int, ProductCode varchar(255), " & _
                    "ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4), TotalCoupon int, ProductSetType int) " & _
                    "ENGINE = InnoDB"
            dbUtil.sqlExecute(strSQL, objCnn)
        Else
            If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_PromotionDiscountSummary Engine = 'INNODB'", objCnn)
            End If
        End If

        ' Index creation is attempted on every call, and any error it raises, such as an index
        ' already being there, is swallowed.
        Try
            dbUtil.sqlExecute("alter table `Summary_PromotionDiscountSummary` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_PromotionDiscountSummary` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        Dim strWhere As String = ""

        If StartDate <> "" Then
            strWhere = strWhere & " AND a.SaleDate >= " & StartDate
        End If

        If EndDate <> "" Then
            strWhere = strWhere & " AND a.SaleDate <= " & EndDate
        End If


        ' The three sources below share this insert list, so each select must yield its eleven
        ' values in this order.
        Dim strInsert As String = "Insert INTO Summary_PromotionDiscountSummary(ShopID, SaleDate, PromotionID, ProductID, ProductCode, ProductName, Amount, PricePerUnit, Discount, TotalCoupon, ProductSetType) "

        ' Rows for the key's shop and date pairs, or else for the date range, are removed before
        ' the refill. With neither a key nor dates, the whole table is emptied.
        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SUMMARYPROMOTION, "SaleDate", "ShopID", "Summary_PromotionDiscountSummary")
        Else
            strSQL = "Delete a From Summary_PromotionDiscountSummary a Where 0=0 " & strWhere
            dbUtil.sqlExecute(strSQL, objCnn)
        End If
        Dim strJoin As String
        Dim strWhereRecreate As String
        ' strWhereRecreate carries either the key condition or the date range. It is reused in
        ' every query below, including the voucher subquery, so all sources read the same
        ' transactions.
        If reportKeyForPrepareData <> "" Then
            strJoin = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                " rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            strWhereRecreate = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & _
                "' AND " & " rc.ReportTypeID = " & REPORTTYPE_SUMMARYPROMOTION & " "
        Else
            strJoin = " "
            strWhereRecreate = " " & strWhere
        End If

        Dim strOrderTable As String
        ' The table name carries the current time to the minute. As a temporary table it is
        ' visible only to this connection, and it is dropped before creation and again at the end.
        strOrderTable = "PromotionDiscountSummaryByOrder" & Format(Now, "ddMMyyyHHmm")
        dbUtil.sqlExecute("Drop Temporary TABLE if exists " & strOrderTable, objCnn)

        ' 1. Order lines with a promotion discount go to a temporary table of this connection alone
        strSQL = "create temporary table if not exists " & strOrderTable & _
                        "(ShopID int, SaleDate datetime, " & _
                        "PriceGroupID int, ProductID int, Amount decimal(18,4), PricePerUnit decimal(18,4), " & _
                        "DiscountPrice decimal(18,4), TransactionID int NOT NULL, ComputerID int NOT NULL, " & _
                        "OrderDetailID int NOT NULL, ProductSetType int) " & _
                        "ENGINE = InnoDB"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Grouping includes OrderDetailID, so each staged row is one order line under one price
        ' group. The join repeats b.Amount once per discount row, and SUM/COUNT restores a single
        ' quantity: a line of Amount 3 with two discount rows in one group gives 6/2 = 3, while
        ' DiscountPrice adds both rows. Lines with OrderStatusID 3 or 4, bills not in status 2,
        ' bills without a receipt and zero discounts are left out.
        strSQL = "INSERT INTO " & strOrderTable & "(ShopID, SaleDate, PriceGroupID, ProductID, " & _
                "Amount, PricePerUnit, DiscountPrice, TransactionID, ComputerID, OrderDetailID, ProductSetType) " & _
                "select a.ShopID, a.SaleDate, c.PriceGroupID, b.ProductID, " & _
                "SUM(b.Amount)/ COUNT(*) as Amount, b.RetailPrice, SUM(DiscountPrice) as DiscountPrice, " & _
                "c.TransactionID, c.ComputerID, c.OrderDetailID, b.ProductSetType " & _
                "From ordertransaction a " & strJoin & _
                " inner join orderdetail b " & _
                "ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                " inner join orderpromotiondiscountdetail c " & _
                "ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " & _
                "Where b.OrderStatusID NOT IN (3,4) AND a.TransactionStatusID=2 AND a.ReceiptID > 0 " & _
                "AND c.DiscountPrice <> 0 " & _
                strWhereRecreate & _
                " Group By a.ShopID,a.SaleDate,c.PriceGroupID,b.ProductID,b.RetailPrice,b.ProductSetType, c.TransactionID, c.ComputerID, c.OrderDetailID "

        dbUtil.sqlExecute(strSQL, objCnn)

        ' 2. The temporary table is summed per product into Summary_PromotionDiscountSummary
        strSQL = "select a.ShopID,a.SaleDate, a.PriceGroupID, a.ProductID, p.ProductCode, p.ProductName, Sum(a.Amount) as Amount,  a.PricePerUnit, Sum(a.DiscountPrice) as DiscountPrice,  " & _
                    "SUM(IF(e.TotalCoupon is NULL,0,e.TotalCoupon))/ Count(*) as TotalCoupon, a.ProductSetType " & _
                    "From " & strOrderTable & " a left outer join promotionpricegroup d ON a.pricegroupid=d.pricegroupid " & _
                    " left outer join Products p " & _
                    "ON a.ProductID=p.ProductID " & _
                    " left outer join (select a.transactionid,a.computerid,PriceGroupID,count(*) As TotalCoupon    From ordertransaction a " & _
                    strJoin & _
                    " INNER " & _
                    "JOIN paybyvoucher b ON  a.TransactionID=b.TransactionID AND a.computerid=b.computerid    Where 1=1 " & _
                    strWhereRecreate & _
                    "    Group By a.TransactionID, a.ComputerId, b.PriceGroupID) e ON    a.TransactionID = e.TransactionID AND a.ComputerID = e.ComputerID AND e.PriceGroupID = a.PriceGroupID  " & _
                    "Group By a.ShopID,a.SaleDate, a.PriceGroupID, a.ProductID, p.ProductCode, p.ProductName, a.PricePerUnit, " & _
                    "a.ProductSetType "

        dbUtil.sqlExecute(strInsert & strSQL, objCnn)

        ' Second source: status 5 order lines carrying a PromotionNPriceID. The discount is
        ' TotalRetailPrice minus SalePrice from orderdiscountdetail, and TotalCoupon is 0. Inner
        ' joins drop lines whose price group or product has no matching row.
        strSQL = "Select a.ShopID,a.SaleDate,b.PromotionNPriceID As PriceGroupID,b.ProductID,p.ProductCode,p.ProductName,SUM(b.Amount),b.RetailPrice, " & _
                " SUM(c.TotalRetailPrice-c.SalePrice),0 As TotalCoupon,b.ProductSetType From ordertransaction a " & strJoin & _
                " inner join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                " inner join orderdiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " & _
                " inner join promotionpricegroup d ON b.PromotionNPriceID=d.pricegroupid " & _
                "inner join Products p ON b.ProductID=p.ProductID " & _
                "Where b.OrderStatusID=5 AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND b.PromotionNPriceID<>0 " & strWhereRecreate & _
                " Group By a.ShopID,a.SaleDate,b.PromotionNPriceID,b.ProductID,p.ProductCode,p.ProductName,b.RetailPrice,b.ProductSetType "
        dbUtil.sqlExecute(strInsert & strSQL, objCnn)

        ' Third source, same shape but keyed on PromotionPriceID and with no filter on
        ' OrderStatusID.
        strSQL = "select a.ShopID,a.SaleDate,b.PromotionPriceID As PriceGroupID,b.ProductID,p.ProductCode,p.ProductName,SUM(b.Amount),b.RetailPrice, " & _
                " SUM(c.TotalRetailPrice-c.SalePrice),0 As TotalCoupon,b.ProductSetType From ordertransaction a " & strJoin & _
                " inner join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
                " inner join orderdiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid " & _
                " inner join promotionpricegroup d ON b.PromotionPriceID=d.pricegroupid " & _
                "inner join Products p ON b.ProductID=p.ProductID " & _
                "Where  a.TransactionStatusID=2 AND a.ReceiptID>0 AND b.PromotionPriceID<>0 " & strWhereRecreate & _
                " Group By a.ShopID,a.SaleDate,b.PromotionPriceID,b.ProductID,p.ProductCode,p.ProductName,b.RetailPrice,b.ProductSetType "

        dbUtil.sqlExecute(strInsert & strSQL, objCnn)
        dbUtil.sqlExecute("Drop Temporary TABLE if exists " & strOrderTable, objCnn)

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds two hourly sales tables from OrderTransaction, both per shop, sale date and
    ''' DocType. Summary_HourlyReport is grouped by the hour of OpenTime and
    ''' Summary_HourlyReport_PaidTime by the hour of PaidTime. Columns that depend on the
    ''' OrderTransaction schema are chosen first, then a loop runs the two inserts.
    ''' </summary>
    Public Shared Function GenSummaryHourlyData(ByVal dbutil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim strWhere As String = ""
        If StartDate <> "" Then
            strWhere = strWhere & " AND a.SaleDate >= " & StartDate
        End If

        If EndDate <> "" Then
            strWhere = strWhere & " AND a.SaleDate <= " & EndDate
        End If

        Dim nCountCycle As Integer
        dbutil.sqlExecute("drop view if exists Summary_HourlyReport", objCnn)
        dbutil.sqlExecute("drop view if exists Summary_HourlyReport_PaidTime", objCnn)

        Dim blnFound As Boolean
        ' If ReceiptProductRetailPrice exists, the sale price is that value less ReceiptDiscount;
        ' otherwise it is derived from ReceiptSalePrice. Example: ReceiptSalePrice 107,
        ' ServiceCharge 10, ServiceChargeVAT 0.7 and TransactionExcludeVAT 0 give a sale price of
        ' 96.3. With ReceiptDiscount 5, the retail price is 101.3.
        blnFound = POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "OrderTransaction", "ReceiptProductRetailPrice")

        Dim ReceiptSalePriceExcludeVAT As String
        Dim ReceiptProductRetailPrice As String

        If blnFound = True Then
            ReceiptSalePriceExcludeVAT = "a.ReceiptProductRetailPrice-a.ReceiptDiscount"
            ReceiptProductRetailPrice = "a.ReceiptProductRetailPrice"
        Else
            ReceiptSalePriceExcludeVAT = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT"
            ReceiptProductRetailPrice = "a.ReceiptSalePrice-a.ServiceCharge-a.ServiceChargeVAT-a.TransactionExcludeVAT+a.ReceiptDiscount"
        End If

        Dim strFieldOtherIncome As String
        Dim strFieldCreTable As String
        Dim strFieldInsert As String
        strFieldOtherIncome = ""
        strFieldCreTable = ""
        strFieldInsert = ""
        ' When OrderTransactionOtherIncomeDetail exists, other income sums are added to the
        ' create, select and insert column lists. All three strings are set together.
        blnFound = POSDBSQLFront.POSUtilSQL.IsTableExist(dbutil, objCnn, "OrderTransactionOtherIncomeDetail")
        If blnFound = True Then
            strFieldOtherIncome = ",SUM(a.OtherIncome) As OtherIncome,SUM(a.OtherIncomeVAT) As OtherIncomeVAT"
            strFieldCreTable = ",OtherIncome decimal(18,4),OtherIncomeVAT decimal(18,4)"
            strFieldInsert = ",OtherIncome,OtherIncomeVAT"
        End If
        Dim strSQL As String
        strSQL = "SHOW TABLE STATUS WHERE NAME='Summary_HourlyReport'"
        Dim dt As DataTable = dbutil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            strSQL = "create table if not exists Summary_HourlyReport " & _
                    "(Hourly tinyint, ShopID int, SaleDate datetime, DocType smallint,TotalBill int, TotalCustomer int, " & _
                    "TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), " & _
                    "ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), ReceiptTotalAmount decimal(18,4), TotalDiscount decimal(18,4), SalePrice decimal(18,4), " & _
                    "TotalRetailPrice decimal(18,4)" & _
                    strFieldCreTable & _
                    ") ENGINE = InnoDB"
            dbutil.sqlExecute(strSQL, objCnn)
        Else
            If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then
                dbutil.sqlExecute("ALTER Table Summary_HourlyReport Engine = 'INNODB'", objCnn)
            End If
        End If

        ' ReceiptPayPrice and TransactionExemptVAT are added with default 0 to hourly tables
        ' created without them.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "Summary_HourlyReport", "ReceiptPayPrice") = False Then
            dbutil.sqlExecute("ALTER Table Summary_HourlyReport Add ReceiptPayPrice decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
        End If

        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "Summary_HourlyReport", "TransactionExemptVAT") = False Then
            dbutil.sqlExecute("ALTER Table Summary_HourlyReport Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
        End If

        Try
            dbutil.sqlExecute("alter table `Summary_HourlyReport` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbutil.sqlExecute("alter table `Summary_HourlyReport` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        strSQL = "SHOW TABLE STATUS WHERE NAME='Summary_HourlyReport_PaidTime'"
        dt = dbutil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            strSQL = "create table if not exists Summary_HourlyReport_PaidTime " & _
                    "(Hourly tinyint, ShopID int, SaleDate datetime, DocType smallint,TotalBill int, TotalCustomer int, " & _
                    "TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), " & _
                    "ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionExemptVAT decimal(18,4), ReceiptTotalAmount decimal(18,4), TotalDiscount decimal(18,4), SalePrice decimal(18,4), " & _
                    "TotalRetailPrice decimal(18,4), ReceiptPayPrice decimal(18,4) " & _
                    strFieldCreTable & _
                    ") ENGINE = InnoDB"
            dbutil.sqlExecute(strSQL, objCnn)
        Else
            If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then
                dbutil.sqlExecute("ALTER Table Summary_HourlyReport_PaidTime Engine = 'INNODB'", objCnn)
            End If
        End If

        ' The PaidTime table is created with ReceiptPayPrice, so only the exempt VAT column is
        ' checked for it.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "Summary_HourlyReport_PaidTime", "TransactionExemptVAT") = False Then
            dbutil.sqlExecute("ALTER Table Summary_HourlyReport_PaidTime Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
        End If

        Try
            dbutil.sqlExecute("alter table `Summary_HourlyReport_PaidTime` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbutil.sqlExecute("alter table `Summary_HourlyReport_PaidTime` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try

        ' Both hourly tables are cleared in one step for the key or the date range, so the two
        ' stay in step.
        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbutil, objCnn, reportKeyForPrepareData, REPORTTYPE_HOURLYDATA, "SaleDate", "ShopID", "Summary_HourlyReport", "Summary_HourlyReport_PaidTime")
        Else
            ' delete the existing data of the date range before it is generated again
            strSQL = "Delete a From Summary_HourlyReport a Where 0=0 " & strWhere
            dbutil.sqlExecute(strSQL, objCnn)
            strSQL = "Delete a From Summary_HourlyReport_PaidTime a Where 0=0 " & strWhere
            dbutil.sqlExecute(strSQL, objCnn)
        End If
        Dim strJoin As String
        Dim strWhereRecreate As String
        Dim strFieldExemptVAT As String

        If reportKeyForPrepareData <> "" Then
            strJoin = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                " rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            strWhereRecreate = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & _
                "' AND " & " rc.ReportTypeID = " & REPORTTYPE_HOURLYDATA & " "
        Else
            strJoin = " "
            strWhereRecreate = " " & strWhere
        End If

        strFieldExemptVAT = ""
        ' When OrderTransaction has no TransactionExemptVAT column, a constant 0 fills the summary
        ' column. This keeps the select and insert lists the same length.
        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "OrderTransaction", "TransactionExemptVAT") = True Then
            strFieldExemptVAT = strFieldExemptVAT & _
                    ", Sum(a.TransactionExemptVAT) as TransactionExemptVAT "
        Else
            strFieldExemptVAT = strFieldExemptVAT & ", 0 as TransactionExemptVAT "
        End If
        Dim hourField As String
        Dim hourTable As String
        nCountCycle = 0

        ' The loop runs exactly twice: cycle 0 fills the OpenTime table and cycle 1 the PaidTime
        ' table. A bill opened at 13:45 and paid at 14:10 lands in hour 13 of the first table and
        ' hour 14 of the second.
        While True
            If nCountCycle = 0 Then
                hourField = "a.OpenTime"
                hourTable = "Summary_HourlyReport"
            Else
                hourField = "a.PaidTime"
                hourTable = "Summary_HourlyReport_PaidTime"
            End If

            ' HOUR gives a value from 0 to 23. Values are placed by position: after
            ' ReceiptPayPrice come the optional other income fields, then TransactionExemptVAT,
            ' matching the insert list. TotalBill counts distinct TransactionID and ComputerID
            ' pairs.
            strSQL = "select HOUR(" & hourField & ") As Hourly" & _
                    ",a.ShopID,a.SaleDate,a.DocType,count(distinct a.TransactionID,a.ComputerID) AS TotalBill, SUM(a.NoCustomer) AS TotalCustomer,SUM(a.TransactionVATable) AS TransactionVATable," & _
                    "SUM(a.TransactionVAT) AS TransactionVAT, SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT," & _
                    "SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT,SUM(a.ReceiptTotalAmount) AS Amount,SUM(a.ReceiptDiscount) AS TotalDiscount, SUM(" & ReceiptSalePriceExcludeVAT & ") AS SalePrice, " & _
                    "SUM(" & ReceiptProductRetailPrice & ") As TotalRetailPrice, Sum(ReceiptPayPrice) as ReceiptPayPrice " & strFieldOtherIncome & strFieldExemptVAT & " " & _
                    "FROM OrderTransaction a " & strJoin & _
                    " Where a.TransactionStatusID IN (2,11) AND a.ReceiptID>0 " & _
                    strWhereRecreate & _
                    " Group By a.ShopID,a.SaleDate,a.DocType,HOUR(" & hourField & ")"

            Dim strInsert As String = "insert into " & hourTable & "(Hourly, ShopID, SaleDate, DocType, totalBill, TotalCustomer, TransactionVATAble, TransactionVAT, " & _
                    " TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, ReceiptTotalAmount, TotalDiscount, SalePrice, TotalRetailPrice, " & _
                    " ReceiptPayPrice" & strFieldInsert & ", TransactionExemptVAT) "

            dbutil.sqlExecute(strInsert & strSQL, objCnn)

            nCountCycle = nCountCycle + 1
            If nCountCycle >= 2 Then Exit While
        End While
        Return True
    End Function
    ''' <summary>
    ''' Public entry for the plain promotion summary. It always passes isBySaleMode False, so
    ''' Summary_PromotionReport is filled under REPORTTYPE_PROMOTIONDATA.
    ''' </summary>
    Public Shared Function GenSummaryPromotionData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean

        Return GenSummaryPromotionDataProcess(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate, False)

    End Function
End Class
