' Builds pre-generated MySQL summary tables, each for either a date range or the shop and date
' pairs stored under a re-create key. Each builder follows the same steps. It creates its target
' table when SHOW TABLE STATUS finds none, then tries to add indexes. Next it deletes the rows
' that fall in scope, and last it refills them with INSERT ... SELECT from the order tables.
' Deleting before inserting is what lets a rerun over the same scope replace rows instead of
' doubling them. The sale summary totals each transaction in a connection-only temporary table
' before grouping per day and shop. The flexible-set builder fills Summary_FlexibleOrderDetail
' first, because its two later steps read from it.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Data
Imports POSCalculateDataForExport.POSCalculateDataForExport
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports POSMySQL.SQL.ShopDBTableName.ShopDBTableName
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class PreGenSQL
    ''' <summary>
    ''' Fills Summary_ProductReport_CombineSaleNonSale from two sources: rows from
    ''' Summary_ProductReport, then rows from Summary_ProductReport_StockOnly. Both copies use the
    ''' same column lists, join and filter. It returns True whenever it reaches the end, since there
    ''' is no False path.
    ''' </summary>
    Public Shared Function GenSummary_ProductReport_CombineSaleNonSale(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim SqlStr, whereStr, reCreateJoinStr As String
        Dim dt As DataTable
        Dim isExportSaleTransaction As Boolean
        ' The stored property decides whether the eight VAT-split columns are copied. When it is
        ' not 1, those columns keep their default 0 in the rows inserted below.
        isExportSaleTransaction = (GetProgramPropertyValueInDB(dbutil, objCnn, 9, 1, 5, 0) = 1)
        SqlStr = "SHOW TABLE STATUS " & _
                 "WHERE NAME='Summary_ProductReport_CombineSaleNonSale'"
        ' SHOW TABLE STATUS with a WHERE on NAME returns one row per matching table in the current
        ' database, so zero rows means the table is absent.
        dt = dbutil.List(SqlStr, objCnn)
        If dt.Rows.Count = 0 Then
            SqlStr = "Create Table Summary_ProductReport_CombineSaleNonSale (SaleDate datetime, ShopID int, " & _
                     "ShopCode varchar(20), ShopName varchar(100), ProductLinkID int, " & _
                     "TransactionStatusID tinyint, OtherFoodName varchar(200), OrderStatusID tinyint, ProductSetType smallint, VATType tinyint, DocType smallint, " & _
                     "ProductID int, ProductCode varchar(20), ProductName varchar(200), ProductDeptName varchar(100), ProductGroupName varchar(100), " & _
                     "ProductGroupCode varchar(20), ProductDeptCode varchar(20), GroupOrdering int, DeptOrdering int, SaleMode tinyint, " & _
                     "SaleModeName varchar(100), PositionPrefix varchar(20), PrefixText varchar(20), " & _
                     "Amount decimal(18,4), TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), SalePrice decimal(18,4), " & _
                     "MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), " & _
                     "OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4)) " & _
                     "ENGINE = InnoDB "
            dbutil.sqlExecute(SqlStr, objCnn)
            ' A newly created table is empty, so the date range is dropped. The copy below then
            ' takes every date unless a report key limits it.
            StartDate = "" : EndDate = ""
        End If
        'check if field exist or not
        Dim isBeforeVATFieldExist As Boolean = POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbutil, objCnn, "Summary_ProductReport_CombineSaleNonSale", "Sale_SalePriceBeforeVAT")
        ' Presence of Sale_SalePriceBeforeVAT stands for the whole group of eight columns, because
        ' all eight are added together here.
        If isBeforeVATFieldExist = False Then
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_ServiceChargeBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbutil.sqlExecute("ALTER Table Summary_ProductReport_CombineSaleNonSale ADD Sale_ServiceChargeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
        End If
        ' Any exception from these ALTERs, such as one for an index that already exists, is caught
        ' and ignored so the build goes on. Both statements share one Try, so a failure of the
        ' first skips the second on that run.
        Try
            dbutil.sqlExecute("alter table `Summary_ProductReport_CombineSaleNonSale` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbutil.sqlExecute("alter table `Summary_ProductReport_CombineSaleNonSale` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try
        ' The bounds are spliced as they are after >= and <=, so StartDate and EndDate must
        ' already be SQL date expressions, for example quoted literals. An empty value leaves that
        ' side of the range open.
        whereStr = ""
        If StartDate <> "" Then
            whereStr += " AND a.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            whereStr += " AND a.SaleDate <= " & EndDate
        End If

        If reportKeyForPrepareData <> "" Then
            ' The key, the report type, the date and shop column names and the table name go to
            ' the shared delete routine instead of the date-range delete.
            DeleteDataInPreGenSummaryTableFromReportKey(dbutil, objCnn, reportKeyForPrepareData, REPORTTYPE_PRODUCTREPORT_SALENONSALE, ProductReportSale_SaleDate, ProductReportSale_ShopID, "Summary_ProductReport_CombineSaleNonSale")
        Else
            ' The delete takes the range of the copy below, either bound open.
            SqlStr = "Delete a From Summary_ProductReport_CombineSaleNonSale a " & _
                     "Where 0=0 " & whereStr
            dbutil.sqlExecute(SqlStr, objCnn)
        End If

        ' With a key, the date bounds are replaced rather than added to. The inner join keeps only
        ' source rows whose shop and sale date match a row stored under this key and report type.
        ' For example, if the key holds shop 3 on two days, just those two days of shop 3 are
        ' copied, whatever StartDate and EndDate say.
        If reportKeyForPrepareData <> "" Then
            reCreateJoinStr = " INNER JOIN " & TableName_ReportSummaryForReCreateSummary & " rc" & _
                       " ON rc." & ReportSummaryForReCreateSummary_ShopID & " = a." & ProductReportSale_ShopID & _
                       " AND rc." & ReportSummaryForReCreateSummary_SaleDate & " = a." & ProductReportSale_SaleDate & " "
            ' The key passes through ReplaceSuitableStringForSQL and is then wrapped in single
            ' quotes inside the SQL text.
            whereStr = " AND rc." & ReportSummaryForReCreateSummary_ReCreateKey & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                        " rc." & ReportSummaryForReCreateSummary_ReportTypeID & " = " & REPORTTYPE_PRODUCTREPORT_SALENONSALE & " "
        Else
            reCreateJoinStr = " "
            ' The leading space keeps the filter apart from the text it is appended to.
            whereStr = " " & whereStr
        End If


        Dim vatInsertFieldStr, vatSelectFieldStr As String
        Dim insertStr, SelectStr As String
        ' The insert list and the select list hold the same eight names in the same order, so
        ' target and source columns line up. They are also set empty together.
        If isExportSaleTransaction = True Then
            vatInsertFieldStr = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, " & _
                          "Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT, Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT "
            vatSelectFieldStr = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, " & _
                           "Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT, Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT "
        Else
            vatInsertFieldStr = "" : vatSelectFieldStr = ""
        End If

        'Add Product have transaction
        insertStr = "INSERT INTO Summary_ProductReport_CombineSaleNonSale(SaleDate, ShopID, ShopCode, ShopName, ProductLinkID, " & _
                    "TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, ProductID, ProductCode, " & _
                    "ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, " & _
                    "SaleModeName, PositionPrefix, PrefixText, Amount, TotalPrice, TotalRetailPrice, SalePrice, " & _
                    "MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                    "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" & _
                    vatInsertFieldStr & ") "
        SelectStr = "Select a.SaleDate, a.ShopID, ShopCode, ShopName, ProductLinkID, TransactionStatusID, OtherFoodName, " & _
                        " OrderStatusID, ProductSetType, VATType, DocType, ProductID, ProductCode, " & _
                        " ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, " & _
                        " SaleModeName, PositionPrefix, PrefixText, " & _
                        " Amount, totalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                        " OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount " & _
                        vatSelectFieldStr
        ' The leading 0=0 lets every later filter begin with AND. Rows of stock-only transactions
        ' (TransactionStatusID 11) are not copied; they come from Summary_ProductReport_StockOnly.
        SqlStr = insertStr & _
                SelectStr & _
                 "From Summary_ProductReport a " & reCreateJoinStr & _
                 "Where 0=0 AND TransactionStatusID <> 11 " & whereStr
        ' The join and filter built above are reused unchanged for the second source, so a key or
        ' date range limits both copies in the same way.
        dbutil.sqlExecute(SqlStr, objCnn)

        'Add Product have not transaction
        SqlStr = "INSERT INTO Summary_ProductReport_CombineSaleNonSale(SaleDate, ShopID, ShopCode, ShopName, ProductLinkID, " & _
                    "TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, DocType, ProductID, ProductCode, " & _
                    "ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, " & _
                    "SaleModeName, PositionPrefix, PrefixText, Amount, TotalPrice, TotalRetailPrice, SalePrice, " & _
                    "MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                    "OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" & _
                    vatInsertFieldStr & ") " & _
                   "Select a.SaleDate, a.ShopID, ShopCode, ShopName, ProductLinkID, TransactionStatusID, OtherFoodName, " & _
                        " OrderStatusID, ProductSetType, VATType, DocType, ProductID, ProductCode, " & _
                        " ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, " & _
                        " SaleModeName, PositionPrefix, PrefixText, " & _
                        " Amount, totalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, " & _
                        " OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount " & _
                        vatSelectFieldStr & _
                 "From Summary_ProductReport_StockOnly a " & reCreateJoinStr & _
                 "Where 0=0 " & whereStr
        ' Rows from the stock-only table are appended after the sale rows. Nothing merges the two
        ' sets, so each source keeps its own rows in the combined table.
        dbutil.sqlExecute(SqlStr, objCnn)

        Return True
    End Function
    ''' <summary>
    ''' Builds per-day, per-shop, per-status receipt totals in two stages. It first sums each
    ''' transaction's order lines into a temporary table, then groups those sums with the
    ''' transaction-level charges. It returns True when it reaches the end.
    ''' </summary>
    Public Shared Function GenSummary_SaleSummaryFromOrderDetail(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim SqlStr, reCreateJoinStr As String
        Dim dt As DataTable
        ' The work table is a temporary table, so it belongs to this connection alone and runs
        ' started at the same time on other connections cannot drop or refill it.
        Dim tempTableSaleDetail As String = "SummaryFromOrderDiscountDetail" & Format(Now, "DDmmyyyyHHMMSS")
        'Create table
        SqlStr = "Drop Temporary Table If Exists " & tempTableSaleDetail
        ' Dropping first clears any table of the same name left on this connection by an earlier
        ' run that stopped before the final drop.
        dbutil.sqlExecute(SqlStr, objCnn)
        SqlStr = "Create Temporary Table If Not Exists " & tempTableSaleDetail & " (TransactionID int, ComputerID int, TotalAmount decimal(18,4), " & _
                "TotalRetailPrice decimal(18,4), TotalDiscount decimal(18,4), SalePrice decimal(18,4)) ENGINE = InnoDB "
        dbutil.sqlExecute(SqlStr, objCnn)
        ' The index on (TransactionID, ComputerID) matches the join back to OrderTransaction in
        ' the second stage.
        SqlStr = "alter table " & tempTableSaleDetail & " add index `TransactionIndex` (TransactionID, ComputerID)"
        dbutil.sqlExecute(SqlStr, objCnn)

        SqlStr = "SHOW TABLE STATUS " & _
                 "WHERE NAME='Summary_SaleSummaryFromOrderDetail'"
        dt = dbutil.List(SqlStr, objCnn)
        If dt.Rows.Count = 0 Then
            SqlStr = "Create Table Summary_SaleSummaryFromOrderDetail (SaleDate datetime, ShopID int, " & _
                     "ShopCode varchar(20), ShopName varchar(100), TransactionStatusID tinyint, " & _
                     "TotalAmount decimal(18,4), TotalRetailPrice decimal(18,4), TotalDiscount decimal(18,4), SalePrice decimal(18,4), " & _
                     "TotalPay decimal(18,4), TotalReceipt int NOT NULL) ENGINE = InnoDB "
            dbutil.sqlExecute(SqlStr, objCnn)
            StartDate = "" : EndDate = ""
        End If
        Try
            dbutil.sqlExecute("alter table `Summary_SaleSummaryFromOrderDetail` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbutil.sqlExecute("alter table `Summary_SaleSummaryFromOrderDetail` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try
        Dim whereCondition As String = ""
        If StartDate <> "" Then
            whereCondition += " AND ot.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            whereCondition += " AND ot.SaleDate <= " & EndDate
        End If
        ' With a key, the same shared delete routine is used with this report type and the sale
        ' summary's date and shop columns.
        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbutil, objCnn, reportKeyForPrepareData, REPORTTYPE_SALESUMMARYFROMORDERDETAIL, SaleSummary_SaleDate, SaleSummary_ShopID, "Summary_SaleSummaryFromOrderDetail")
        Else
            SqlStr = "Delete ot From Summary_SaleSummaryFromOrderDetail ot " & _
                     "Where 0=0 " & whereCondition
            dbutil.sqlExecute(SqlStr, objCnn)
        End If

        If reportKeyForPrepareData <> "" Then
            ' The key table is joined in comma style, so its match on ShopID and SaleDate lives in
            ' whereCondition. The two strings only work together. With a key the date bounds are
            ' dropped.
            reCreateJoinStr = ", ReportSummaryForReCreateSummary rc "
            whereCondition = " AND rc.ShopID = ot.ShopID AND rc.SaleDate = ot.SaleDate AND rc.ReCreateKey = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                " rc.ReportTypeID = " & REPORTTYPE_SALESUMMARYFROMORDERDETAIL & " "
        Else
            reCreateJoinStr = " "
            whereCondition = " " & whereCondition
        End If

        ' Stage one writes one row per TransactionID and ComputerID. Lines with a negative
        ' ProductSetType use TotalPrice in place of TotalRetailPrice. For example, a line with
        ' TotalPrice 100, TotalRetailPrice 120 and SalePrice 90 adds 100 and 10 when
        ' ProductSetType is -1, but 120 and 30 otherwise. Lines with OrderStatusID 3 and
        ' transactions with ReceiptID 0 are left out.
        SqlStr = "INSERT INTO " & tempTableSaleDetail & "(TransactionID, ComputerID, TotalAmount, TotalRetailPrice, TotalDiscount, " & _
                 "SalePrice) " & _
                 "Select ot.TransactionID, ot.ComputerID, Sum(od.Amount) as TotalAmount, " & _
                 "Sum(IF (od.ProductSetType < 0, odd.TotalPrice, odd.TotalRetailPrice)) as TotalRetailPrice,  " & _
                 "Sum(If (od.ProductSetType < 0, odd.TotalPrice - odd.SalePrice, odd.TotalRetailPrice - odd.SalePrice)) as TotalDiscount,  " & _
                 "Sum(odd.SalePrice) as SalePrice " & _
                 "From OrderTransaction ot, OrderDetail od, OrderDiscountDetail odd " & reCreateJoinStr & _
                 "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                 " od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND od.OrderDetailID = odd.OrderDetailID AND " & _
                 " od.OrderStatusID NOT IN (3) AND ot.ReceiptID <> 0 " & whereCondition & _
                 " Group By ot.TransactionID, ot.ComputerID "
        dbutil.sqlExecute(SqlStr, objCnn)

        ' Stage two applies no date or key filter of its own. It relies on the temporary table
        ' holding only in-scope transactions. Shop code and name come from ProductLevel where
        ' ProductLevelID equals ShopID, so a shop with no such row is dropped. Each temporary row
        ' already sums one transaction, so each matching OrderTransaction row adds its charges
        ' once.
        SqlStr = "INSERT INTO Summary_SaleSummaryFromOrderDetail(SaleDate, ShopID, ShopCode, ShopName, TransactionStatusID, " & _
                 " TotalAmount, TotalRetailPrice, TotalDiscount, SalePrice, " & _
                 "TotalPay, TotalReceipt) " & _
                 "Select ot.SaleDate, ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.TransactionStatusID, " & _
                 " Sum(od.TotalAmount) as TotalAmount, Sum(od.TotalRetailPrice) as TotalRetailPrice, Sum(TotalDiscount) as TotalDiscount, " & _
                 " Sum(od.SalePrice + ot.ServiceCharge + ot.ServiceChargeVAT + ot.TransactionExcludeVAT + " & _
                 "ot.OtherIncome + ot.OtherIncomeVAT) as SalePrice, " & _
                 " Sum(od.SalePrice + ot.ServiceCharge + ot.ServiceChargeVAT + ot.TransactionExcludeVAT + ot.OtherIncome + ot.OtherIncomeVAT " & _
                 " + (ot.ReceiptPayPrice - ot.ReceiptSalePrice)) as TotalPay, " & _
                 " Count(Distinct ot.TransactionID, ot.ComputerID) as TotalReceipt " & _
                 "From OrderTransaction ot, " & tempTableSaleDetail & " od, ProductLevel pl " & _
                 "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                 " ot.ReceiptID <> 0 AND ot.ShopID = pl.ProductLevelID " & _
                 " Group By ot.SaleDate, ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.TransactionStatusID "
        dbutil.sqlExecute(SqlStr, objCnn)

        'Drop temp table
        SqlStr = "Drop Temporary Table If Exists " & tempTableSaleDetail
        ' A MySQL temporary table also disappears when its connection closes. This drop frees it
        ' as soon as the build ends.
        dbutil.sqlExecute(SqlStr, objCnn)

        Return True
    End Function
    ''' <summary>
    ''' Runs the payment helper and then the promotion helper with the same key, range and a True
    ''' flag. Their results are not checked, and this function always returns True.
    ''' </summary>
    Public Shared Function GenSummary_DataBySaleModeReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        GenSummaryPaymentDataProcess(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate, True)
        GenSummaryPromotionDataProcess(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate, True)

        Return True
    End Function
    ''' <summary>
    ''' Fills three tables. Summary_FlexibleOrderDetail gets one row per order line whose
    ''' ProductSetType is 6 or 7. Summary_ProductInFlexible sums the lines linked under each of
    ''' those rows. Summary_FlexibleProductDetail sums the rows of the first table. It returns True
    ''' when it reaches the end.
    ''' </summary>
    Public Shared Function GenSummaryProductInFlexibleSetReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean

        Dim SqlStr, ConditionStr As String
        Dim ProductCondition, flexibleCondition As String
        Dim ConditionJoinReCreate As String

        Dim dt As DataTable

        SqlStr = "SHOW TABLE STATUS " & _
                 "WHERE NAME='Summary_FlexibleProductDetail'"
        dt = dbUtil.List(SqlStr, objCnn)
        ' The existence of Summary_FlexibleProductDetail stands for all three tables, which are
        ' created together, each with its LinkIndex.
        If dt.Rows.Count = 0 Then
            SqlStr = "Create table if not Exists Summary_FlexibleOrderDetail (SaleDate datetime, ShopID int, TransactionStatusID tinyint, OrderStatusID tinyint, " & _
                 " VATPercent decimal(5,2), TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, " & _
                 " FlexibleProductID int NOT NULL, FlexibleVATType tinyint, FlexibleAmount decimal(20,4), " & _
                 " FlexibleTotalPrice decimal(20,4), FlexibleTotalRetailPrice decimal(20,4), FlexibleSalePrice decimal(20,4), " & _
                 " SaleMode tinyint) ENGINE = InnoDB"
            dbUtil.sqlExecute(SqlStr, objCnn)
            SqlStr = "ALTER TABLE Summary_FlexibleOrderDetail ADD Index LinkIndex(TransactionID, ComputerID, OrderDetailID) "
            dbUtil.sqlExecute(SqlStr, objCnn)

            SqlStr = "Create table if not Exists Summary_ProductInFlexible(SaleDate datetime, ShopID int, FlexibleTransactionStatusID tinyint, " & _
                 " FlexibleOrderStatusID tinyint, SaleMode tinyint, FlexibleProductID int NOT NULL, ProductID int NOT NULL, VATType tinyint, " & _
                 " OrderStatusID tinyint, Amount decimal(20,4), TotalPrice decimal(20,4), TotalRetailPrice decimal(20,4), SalePrice decimal(20,4)) ENGINE = InnoDB"
            dbUtil.sqlExecute(SqlStr, objCnn)
            SqlStr = "ALTER TABLE Summary_ProductInFlexible ADD Index LinkIndex(SaleDate, ShopID, FlexibleTransactionStatusID, " & _
                     "FlexibleOrderStatusID, SaleMode, FlexibleProductID) "
            dbUtil.sqlExecute(SqlStr, objCnn)

            SqlStr = "Create table if not Exists Summary_FlexibleProductDetail (SaleDate datetime, ShopID int, FlexibleTransactionStatusID tinyint, " & _
                 " FlexibleOrderStatusID tinyint, VATPercent decimal(5,2), FlexibleProductID int NOT NULL, FlexibleVATType tinyint, FlexibleAmount decimal(20,4), " & _
                 " FlexibleTotalPrice decimal(20,4), FlexibleTotalRetailPrice decimal(20,4), FlexibleSalePrice decimal(20,4), " & _
                 " SaleMode tinyint) ENGINE = InnoDB"
            dbUtil.sqlExecute(SqlStr, objCnn)
            SqlStr = "ALTER TABLE Summary_FlexibleProductDetail ADD Index LinkIndex(SaleDate, ShopID) "
            dbUtil.sqlExecute(SqlStr, objCnn)
        End If

        'Generate Temp for Transaction
        ConditionStr = ""
        ' The deletes alias each table as ot, so this one ot.SaleDate filter fits all three
        ' tables, since each has a SaleDate column.
        If StartDate <> "" Then
            ConditionStr += " AND ot.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            ConditionStr += " AND ot.SaleDate <= " & EndDate
        End If

        If reportKeyForPrepareData <> "" Then
            ' One call covers all three tables, which are passed by name after the date and shop
            ' column names.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT, ProductSummary_SaleDate, ProductSummary_ShopID, "Summary_FlexibleOrderDetail", "Summary_ProductInFlexible", "Summary_FlexibleProductDetail")
        Else
            SqlStr = "Delete ot From Summary_FlexibleOrderDetail ot " & _
                     "Where 0=0 " & ConditionStr
            dbUtil.sqlExecute(SqlStr, objCnn)
            SqlStr = "Delete ot From Summary_ProductInFlexible ot " & _
                     "Where 0=0 " & ConditionStr
            dbUtil.sqlExecute(SqlStr, objCnn)
            SqlStr = "Delete ot From Summary_FlexibleProductDetail ot " & _
                     "Where 0=0 " & ConditionStr
            dbUtil.sqlExecute(SqlStr, objCnn)
        End If
        ' The join text refers to alias ot, so each of the three INSERTs below names its driving
        ' table ot in order to reuse it. In the later two, ot is Summary_FlexibleOrderDetail
        ' rather than OrderTransaction.
        If reportKeyForPrepareData <> "" Then
            ConditionJoinReCreate = " INNER JOIN " & TableName_ReportSummaryForReCreateSummary & " rc" & _
                       " ON " & _
                        " rc." & ReportSummaryForReCreateSummary_ShopID & " = ot." & SaleSummary_ShopID & _
                       " AND rc." & ReportSummaryForReCreateSummary_SaleDate & " = ot." & SaleSummary_SaleDate & " "
            ConditionStr = " AND rc." & ReportSummaryForReCreateSummary_ReCreateKey & " = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                " rc." & ReportSummaryForReCreateSummary_ReportTypeID & " = " & REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT & " "
        Else
            ConditionJoinReCreate = " "
            ConditionStr = " " & ConditionStr
        End If
        ' These lists are spliced into IN (...) clauses. The same status list filters the set
        ' lines in the first INSERT and the linked lines in the next two.
        flexibleCondition = "1, 2, 5"
        ProductCondition = "6, 7"

        'Add Transaction to temp
        SqlStr = "INSERT INTO Summary_FlexibleOrderDetail(SaleDate, ShopID, TransactionStatusID, OrderStatusID, VATPercent, TransactionID, ComputerID, OrderDetailID, " & _
                 "FlexibleProductID, FlexibleVATType, FlexibleAmount, FlexibleTotalPrice, FlexibleTotalRetailPrice, FlexibleSalePrice, " & _
                 "SaleMode) " & _
                 "Select ot.SaleDate, ot.ShopID, ot.TransactionStatusID, od.OrderStatusID, ot.VATPercent, od.TransactionID, od.ComputerID, " & _
                    " od.OrderDetailID, od.ProductID, od.VATType, od.Amount, odd.TotalPrice, odd.TotalRetailPrice, odd.SalePrice, " & _
                    "od.SaleMode " & _
                "From OrderTransaction ot" & ConditionJoinReCreate & _
                    " INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND " & _
                        "ot.ComputerID = od.ComputerID " & _
                     " INNER JOIN OrderDiscountDetail odd ON od.TransactionID = odd.TransactionID AND " & _
                        " od.ComputerID = odd.ComputerID ANd od.OrderDetailID = odd.OrderDetailID " & _
                "Where od.ProductSetType IN (" & ProductCondition & ") AND od.OrderStatusID IN (" & flexibleCondition & ") " & ConditionStr

        ' Each stored row keeps its own TransactionID, ComputerID and OrderDetailID. The next two
        ' inserts find linked lines through those keys, matching OrderDetailID against the link
        ' table's OrderLinkID.
        dbUtil.sqlExecute(SqlStr, objCnn)

        'Product in Flexible
        SqlStr = "INSERT INTO Summary_ProductInFlexible(SaleDate, ShopID, FlexibleTransactionStatusID, FlexibleOrderStatusID, " & _
                    " SaleMode, FlexibleProductID, ProductID, VATType, OrderStatusID, Amount, TotalPrice, TotalRetailPrice, SalePrice) " & _
                "Select ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.SaleMode, ot.FlexibleProductID, " & _
                    " od.ProductID, od.VATType, od.OrderStatusID, Sum(od.Amount), Sum(odd.TotalPrice), Sum(odd.TotalRetailPrice), Sum(odd.SalePrice) " & _
                "From Summary_FlexibleOrderDetail ot " & ConditionJoinReCreate & _
                    " INNER JOIN OrderSpaProductSetLinkDetail osd ON ot.TransactionID = osd.TransactionID AND " & _
                        "ot.ComputerID = osd.ComputerID AND ot.OrderDetailID = osd.OrderLinkID " & _
                    "INNER JOIN OrderDetail od ON od.TransactionID = osd.TransactionID AND " & _
                    "od.ComputerID = osd.ComputerID AND od.OrderDetailID = osd.OrderDetailID " & _
                     " INNER JOIN OrderDiscountDetail odd ON od.TransactionID = odd.TransactionID AND " & _
                        "od.ComputerID = odd.ComputerID ANd od.OrderDetailID = odd.OrderDetailID " & _
                "Where od.OrderStatusID IN (" & flexibleCondition & ") " & ConditionStr & _
                "Group By ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.SaleMode, ot.FlexibleProductID, od.ProductID, " & _
                        " od.VATType, od.OrderStatusID "

        ' Linked lines come from OrderSpaProductSetLinkDetail and are summed per set product and
        ' linked product. For example, two linked lines of product 7 under set product 50, with
        ' Amount 1 and 2 and SalePrice 30 and 60, become one row with Amount 3 and SalePrice 90
        ' when their status and VAT type match. The date filter here applies to the dates stored
        ' in Summary_FlexibleOrderDetail.
        dbUtil.sqlExecute(SqlStr, objCnn)
        SqlStr = "INSERT INTO Summary_ProductInFlexible(SaleDate, ShopID, FlexibleTransactionStatusID, FlexibleOrderStatusID, " & _
                    " SaleMode, FlexibleProductID, ProductID, VATType, OrderStatusID, Amount, TotalPrice, TotalRetailPrice, SalePrice) " & _
                "Select ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.SaleMode, ot.FlexibleProductID, " & _
                    " od.ProductID, od.VATType, od.OrderStatusID, Sum(od.Amount), Sum(odd.TotalPrice), Sum(odd.TotalRetailPrice), Sum(odd.SalePrice) " & _
                "From Summary_FlexibleOrderDetail ot " & ConditionJoinReCreate & _
                    " INNER JOIN OrderProductLinkDetail osd ON ot.TransactionID = osd.TransactionID AND " & _
                        "ot.ComputerID = osd.ComputerID AND ot.OrderDetailID = osd.OrderLinkID " & _
                    "INNER JOIN OrderDetail od ON od.TransactionID = osd.TransactionID AND " & _
                    "od.ComputerID = osd.ComputerID AND od.OrderDetailID = osd.OrderDetailID " & _
                     " INNER JOIN OrderDiscountDetail odd ON od.TransactionID = odd.TransactionID AND " & _
                        "od.ComputerID = odd.ComputerID ANd od.OrderDetailID = odd.OrderDetailID " & _
                "Where od.OrderStatusID IN (" & flexibleCondition & ") " & ConditionStr & _
                "Group By ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.SaleMode, ot.FlexibleProductID, od.ProductID, " & _
                        " od.VATType, od.OrderStatusID "

        ' This query repeats the previous one through OrderProductLinkDetail. Its rows are
        ' inserted separately and not merged, so a set product and linked product pair can appear
        ' once per link table.
        dbUtil.sqlExecute(SqlStr, objCnn)

        'Flexible Summary Details
        SqlStr = "INSERT INTO Summary_FlexibleProductDetail(SaleDate, ShopID, FlexibleTransactionStatusID, FlexibleOrderStatusID, " & _
                " VATPercent, FlexibleProductID, FlexibleVATType, FlexibleAmount, FlexibleTotalPrice, FlexibleTotalRetailPrice, FlexibleSalePrice, " & _
                " SaleMode)  " & _
            "Select ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.VATPercent, ot.FlexibleProductID, ot.FlexibleVATType, " & _
            " Sum(ot.FlexibleAmount) as FlexibleAmount, Sum(ot.FlexibleTotalPrice) as FlexibleTotalPrice,  " & _
            "Sum(ot.FlexibleTotalRetailPrice) as FlexibleTotalRetailPrice, Sum(ot.FlexibleSalePrice) as FlexibleSalePrice, ot.SaleMode " & _
            "From Summary_FlexibleOrderDetail ot " & ConditionJoinReCreate & _
            "Where 1=1 " & ConditionStr & _
            "Group By ot.SaleDate, ot.ShopID, ot.TransactionStatusID, ot.OrderStatusID, ot.VATPercent, ot.FlexibleProductID, " & _
            "ot.FlexibleVATType, ot.SaleMode "
        ' Set lines are summed straight from Summary_FlexibleOrderDetail. For example, two lines
        ' of set product 50 at 100 each, on the same day with the same status, VAT and sale mode,
        ' give one row with FlexibleSalePrice 200. Summary_FlexibleOrderDetail keeps its rows
        ' after this, and the deletes at the start of the next run over the same scope clear them.
        dbUtil.sqlExecute(SqlStr, objCnn)


        ' No step returns False, so True is returned whenever the function reaches this line.
        Return True
    End Function
End Class
