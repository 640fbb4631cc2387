Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class PreGenSQL

#Region "Summary Data"

    ''' <summary>
    ''' This rebuilds both product summary tables for the dates or key given. Schema upgrades run
    ''' first, then the delete, then the two inserts, in that order. The function always returns
    ''' True; errors are not reported through the return value.
    ''' </summary>
    Public Shared Function GenSummaryData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        ' sql is reused for each statement in turn, so every assignment below replaces the
        ' previous text rather than adding to it.
        Dim sql As String = ""
        Dim sqlGenTable As String = ""
        ' dt is reused for both table status checks and the later ordering lookups.
        Dim dt As DataTable
        Dim strSaleDateCon As String = ""
        ' These two fragments choose rows for the first insert. With a report key they hold a join
        ' to the queued shop-day pairs and the key filter. Without one, the join part is blank and
        ' the filter part carries the date bounds. strReCreateCon is also reused inside the second
        ' insert's subquery.
        Dim strInnerReCreateCon As String = "" 'ReCreate[Key]
        Dim strReCreateCon As String = "" 'ReCreate[Key]
        ' The column name comes from GetProductNameForReport with argument 1 and is prefixed with
        ' the Products alias p. It is used only in the first insert, where Products is joined as
        ' p.
        Dim productNameForReport As String = "p." & GetProductNameForReport(dbUtil, objCnn, 1)
        ' Sale mode 1 keeps the plain product name. Other modes add PrefixText before the name
        ' when PositionPrefix is 0 and after it otherwise. For example, prefix "TA-" with "Tea"
        ' gives "TA-Tea" at position 0 and "TeaTA-" at any other position.
        Dim sqlInnerJoinTableProductName As String = "IF(b.SaleMode = 1," & productNameForReport & ",IF(sm.PositionPrefix=0,CONCAT(sm.PrefixText," & productNameForReport & "),CONCAT(" & productNameForReport & ",sm.PrefixText))) As ProductName "
        ' A stored value of 1 turns on the before-VAT and VAT export columns for both inserts.
        Dim bIsExportSaleTransaction As Boolean = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(dbUtil, objCnn, 9, 1, 5, 0) = 1
        ' The three export fragments stay empty unless the export flag is on, and then the inserts
        ' add no Sale_ columns, no export join and no extra sums. They are filled twice, once for
        ' each insert.
        Dim strExportTableToSelectSaleData As String = ""
        Dim strExportFieldToInsertSaleData As String = ""
        Dim strExportFieldToSelectSaleData As String = ""
        Dim strTableId As String = ""
        Dim intId As Integer
        ' The time parts are joined without separators to form a suffix for this run's scratch
        ' table names. This keeps the names apart from tables made by another run.
        Dim arrayTimeData() As String = {Now.Year.ToString, Now.Month.ToString, Now.Day.ToString, Now.Hour.ToString, Now.Minute.ToString, Now.Second.ToString, Now.Millisecond.ToString}
        ' Each part is written without padding, so month 3 adds one digit and month 12 adds two.
        ' The joined string is used only as a table name suffix.
        strTableId = String.Join("", arrayTimeData)
        Dim bIsCopyToActualSaleTable As Boolean = False

        '===================================================================================================
        'Util purpose
        '===================================================================================================
        'sale date condition
        If StartDate <> "" Then
            ' StartDate and EndDate are pasted into the SQL as they are. Callers must pass
            ' ready-quoted MySQL date literals. An empty StartDate adds no lower bound here.
            strSaleDateCon &= " AND a.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            strSaleDateCon &= " AND a.SaleDate <= " & EndDate
        End If

        '===================================================================================================
        'Summary_ProductReport
        '===================================================================================================
        dbUtil.sqlExecute("drop view if exists Summary_ProductReport", objCnn)
        dbUtil.sqlExecute("drop view if exists Summary_ProductReportALL", objCnn)

        'check if the table is created or not
        'create table
        sql = "SHOW TABLE STATUS WHERE NAME='Summary_ProductReport'"
        ' Views with either summary name are dropped just above because SHOW TABLE STATUS lists
        ' views too, and a leftover view would make the table look present. The result has a row
        ' when the object exists, and its Engine column is read below.
        dt = dbUtil.List(sql, objCnn)
        ' When the table is missing it is created. When it exists, it is switched to InnoDB if it
        ' uses another engine.
        If dt.Rows.Count = 0 Then
            ' A fresh table already has VATPercent, so the VATPercent step below is skipped for
            ' it. It lacks the Sale_ columns, which the next step then adds.
            sql = "create table if not Exists Summary_ProductReport (" &
              "SaleDate datetime, " &
              "ShopID int, " &
              "ShopCode varchar(50), " &
              "ShopName varchar(100), " &
              "ProductLinkID int, " &
              "TransactionStatusID tinyint,OtherFoodName varchar(100),OrderStatusID tinyint,ProductSetType smallint,VATType tinyint, VATPercent decimal(10,2), DocType smallint, " &
              "ProductID int, " &
              "ProductCode varchar(50), " &
              "ProductName varchar(100)," &
              "ProductDeptName varchar(100)," &
              "ProductGroupName varchar(100)," &
              "ProductGroupCode varchar(50), " &
              "ProductDeptCode varchar(50)," &
              "GroupOrdering int," &
              "DeptOrdering int," &
              "SaleMode tinyint, SaleModeName varchar(100), PositionPrefix tinyint, PrefixText varchar(50), " &
              "Amount decimal(20,4), " &
              "TotalPrice decimal(20,4), TotalRetailPrice decimal(20,4), SalePrice decimal(20,4), MemberDiscount decimal(20,4), StaffDiscount decimal(20,4), CouponDiscount decimal(20,4), VoucherDiscount decimal(20,4), OtherPercentDiscount decimal(20,4), EachProductOtherDiscount decimal(20,4), PricePromotionDiscount decimal(20,4)" &
              ") ENGINE = InnoDB"

            dbUtil.sqlExecute(sql, objCnn)
        Else
            ' The engine name is compared in upper case, so a table reported as InnoDB in any
            ' letter case is left as it is.
            If Not UCase(dt.Rows(0)("Engine")) = "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_ProductReport Engine = 'INNODB'", objCnn)
            End If
        End If

        'Check if VATPercent exists
        Dim isFieldExists As Boolean = IsFieldNameExist(dbUtil, objCnn, "Summary_ProductReport", "VATPercent")
        If isFieldExists = False Then
            ' Rows that existed before this column default to 0. The update fills them from
            ' CompanyProfile by matching ShopID to CompanyID, and only rows still at 0 are
            ' touched.
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD VATPercent decimal(10,2) NOT NULL DEFAULT '0' After VATType", objCnn)
            sql = "UPDATE Summary_ProductReport s, CompanyProfile c SET s.VATPercent = c.CompanyVAT WHERE s.ShopID = c.CompanyID AND s.VATPercent = 0;"
            dbUtil.sqlExecute(sql, objCnn)
        End If
        'Check if Sale Price and Vat exists
        isFieldExists = IsFieldNameExist(dbUtil, objCnn, "Summary_ProductReport", "Sale_SalePriceBeforeVAT")
        ' Only Sale_SalePriceBeforeVAT is checked, and all eight Sale_ columns are added together
        ' when it is missing. Existing rows get 0 in each, which is also the value the first
        ' insert leaves when export is off.
        If isFieldExists = False Then
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_ServiceChargeBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport ADD Sale_ServiceChargeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
        End If
        '===================================================================================================
        'Summary_ProductReportAll
        '===================================================================================================
        'check if the table is created or not
        'create table
        sql = "SHOW TABLE STATUS WHERE NAME='Summary_ProductReportAll'"
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then
            ' The all-shops table has no ShopID, ShopCode or ShopName columns because its rows
            ' total every shop for a date and product key. Apart from that, its schema mirrors the
            ' per-shop table.
            sql = "create table if not Exists Summary_ProductReportAll (" &
              "SaleDate datetime, " &
              "ProductLinkID int," &
              "TransactionStatusID tinyint, " &
              " OtherFoodName varchar(100), OrderStatusID tinyint,ProductSetType smallint,VATType tinyint, VATPercent decimal(10,2), " &
              " DocType smallint, " &
              "ProductID int," &
              "ProductCode varchar(50)," &
              "ProductName varchar(100), " &
              " ProductDeptName varchar(100)," &
              "ProductGroupName varchar(100)," &
              "ProductGroupCode varchar(50)," &
              "ProductDeptCode varchar(50), " &
              " GroupOrdering int," &
              "DeptOrdering int," &
              " SaleMode tinyint,SaleModeName varchar(100),PositionPrefix tinyint, PrefixText varchar(50), " &
              " Amount decimal(20,4)," &
              " TotalPrice decimal(20,4), TotalRetailPrice decimal(20,4), SalePrice decimal(20,4), " &
              " MemberDiscount decimal(20,4), StaffDiscount decimal(20,4), CouponDiscount decimal(20,4), " &
              " VoucherDiscount decimal(20,4), OtherPercentDiscount decimal(20,4), EachProductOtherDiscount decimal(20,4), " &
              " PricePromotionDiscount decimal(20,4)" &
              ") ENGINE = InnoDB"

            dbUtil.sqlExecute(sql, objCnn)
        Else
            If Not UCase(dt.Rows(0)("Engine")) = "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll Engine = 'INNODB'", objCnn)
            End If
        End If

        'Check if VATPercent exists
        isFieldExists = IsFieldNameExist(dbUtil, objCnn, "Summary_ProductReportAll", "VATPercent")
        If isFieldExists = False Then
            ' This is the same upgrade as for the per-shop table: the column is placed after
            ' VATType and starts at 0 for rows already present.
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD VATPercent decimal(10,2) NOT NULL DEFAULT '0' After VATType", objCnn)
            sql = "UPDATE Summary_ProductReportAll s, CompanyProfile c SET s.VATPercent = c.CompanyVAT WHERE s.VATPercent = 0;"
            dbUtil.sqlExecute(sql, objCnn)
        End If

        isFieldExists = IsFieldNameExist(dbUtil, objCnn, "Summary_ProductReportAll", "Sale_SalePriceBeforeVAT")
        ' The same eight Sale_ columns are added here, again keyed on Sale_SalePriceBeforeVAT
        ' alone, because the second insert copies them by name from the per-shop table.
        If isFieldExists = False Then
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_ServiceChargeBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            dbUtil.sqlExecute("ALTER Table Summary_ProductReportAll ADD Sale_ServiceChargeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
        End If
        ' Adding an index that already exists raises an error. The error is swallowed so that a
        ' rerun does not stop the rebuild.
        Try
            dbUtil.sqlExecute("alter table `summary_productreport` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `summary_productreport` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try
        Try
            ' The all-shops table gets only the SaleDate index since it has no ShopID column.
            dbUtil.sqlExecute("alter table `summary_productreportall` add index `SaleDateIndex` (`SaleDate`)", objCnn)
        Catch ex As Exception
        End Try
        'Create Sale Data for Export
        If bIsExportSaleTransaction = True Then
            ' This runs before the delete and the inserts. When the flag is on, the first insert
            ' inner joins Export_Sale_OrderDetail, so it reads whatever export rows exist for
            ' these orders at that point.
            CreateExportSaleTransactionForGenSummaryData(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate)
        End If
        'delete data that will be recreated
        If reportKeyForPrepareData <> "" Then
            ' With a key, the helper removes rows for the shop and date pairs queued under that
            ' key for REPORTTYPE_SUMMARYDATA, using the column and table names passed in.
            ' StartDate and EndDate play no part in this branch.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SUMMARYDATA, "SaleDate", "ShopID", "Summary_ProductReport", "Summary_ProductReportAll")
        Else
            ' Without a key, rows are removed by the date bounds alone. If both dates are empty,
            ' 0=0 is the only condition, so every row in both tables is deleted before the
            ' rebuild.
            sql = "Delete a From Summary_ProductReport a" & " Where 0=0 " & strSaleDateCon
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Delete a From Summary_ProductReportAll a" & " Where 0=0 " & strSaleDateCon
            dbUtil.sqlExecute(sql, objCnn)
        End If
        'join the shop-days queued under the key, or filter by date
        If reportKeyForPrepareData <> "" Then
            ' The inner join keeps only orders whose ShopID and SaleDate are queued in
            ' ReportSummaryForReCreateSummary. The key and report type filter goes into the WHERE
            ' clause through strReCreateCon, so with a key the StartDate and EndDate bounds are
            ' not applied to the inserts.
            strInnerReCreateCon = " INNER JOIN ReportSummaryForReCreateSummary rc ON rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            ' The key passes through ReplaceSuitableStringForSQL before it is placed between
            ' quotes in the SQL text.
            strReCreateCon = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND  rc.ReportTypeID = " & REPORTTYPE_SUMMARYDATA & " "
        Else
            ' A single space keeps the FROM clause well formed when no queue join is needed.
            strInnerReCreateCon = " "
            strReCreateCon = " " & strSaleDateCon
        End If

        'create dummy groupordering
        dbUtil.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & strTableId, objCnn)
        ' AUTO_INCREMENT numbers rows in insert order, and the insert sorts the distinct codes, so
        ' GroupOrdering is each code's alphabetical rank. For example, group codes C, A, B receive
        ' A=1, B=2, C=3, and groups that share a code share a rank.
        dbUtil.sqlExecute("create table DummyGroupOrdering_" & strTableId & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        ' Lines whose product has no group find no match in the left join below and get a NULL
        ' GroupOrdering.
        dbUtil.sqlExecute("insert into DummyGroupOrdering_" & strTableId & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        dbUtil.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & strTableId, objCnn)
        ' Department ranks are built the same way from ProductDept codes, so DeptOrdering 1 is the
        ' lowest code in sort order.
        dbUtil.sqlExecute("create table DummyDeptOrdering_" & strTableId & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        dbUtil.sqlExecute("insert into DummyDeptOrdering_" & strTableId & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)


        'insert data of Product Report
        If bIsExportSaleTransaction = True Then
            ' These sums come from the joined Export_Sale_OrderDetail rows. They fill the eight
            ' Sale_ columns listed in the same order.
            strExportFieldToInsertSaleData = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT, Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT "
            ' This is an inner join, so with the flag on, any order line without a matching
            ' Export_Sale_OrderDetail row is left out of the summary entirely rather than given
            ' zero Sale_ values.
            strExportTableToSelectSaleData = " INNER JOIN Export_Sale_OrderDetail sod ON b.TransactionID = sod.TransactionID AND b.ComputerID = sod.ComputerID AND b.OrderDetailID = sod.OrderDetailID"
            strExportFieldToSelectSaleData = ", Sum(sod.TotalRetailPriceBeforeVAT) as Sale_TotalRetailPriceBeforeVAT, Sum(sod.TotalRetailPriceVAT) as Sale_TotalRetailPriceVAT, " & _
                 " Sum(sod.SalePriceBeforeVAT) as Sale_SalePriceBeforeVAT, Sum(sod.SalePriceVAT) as Sale_SalePriceVAT, " & _
                 " Sum(sod.DiscountPriceBeforeVAT) as Sale_DiscountPriceBeforeVAT, Sum(sod.DiscountPriceVAT) as Sale_DiscountPriceVAT, " & _
                 " Sum(sod.ServiceChargeBeforeVAT) as Sale_ServiceChargeBeforeVAT, Sum(sod.ServiceChargeVAT) as Sale_ServiceChargeVAT "
        Else
            ' With export off, the first insert's column list and its SELECT both lose the Sale_
            ' parts together, which keeps their positions aligned.
            strExportFieldToInsertSaleData = ""
            strExportTableToSelectSaleData = ""
            strExportFieldToSelectSaleData = ""
        End If

        ' Only orders with ReceiptID > 0 and TransactionStatusID 2 or 11 are counted, and
        ' ProductSetType -1, -3, 14 and 16 are skipped. The inner join to orderdiscountdetail also
        ' drops any detail line that has no discount row. TotalRetailPrice takes
        ' c.TotalRetailPrice when ProductSetType >= 0, c.SalePrice when it is -4, and 0 for any
        ' other negative type.
        sql = "Insert INTO Summary_ProductReport" & _
             "(SaleDate, ShopID, ShopCode, ShopName, ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, VATPercent, Doctype, ProductID, ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, SaleModeName, PositionPrefix, PrefixText, Amount, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" & _
             strExportFieldToInsertSaleData & _
             ") " & _
             "SELECT a.SaleDate,a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,ld.ProductID As ProductLinkID,a.TransactionStatusID," & _
             " b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType,a.VATPercent, a.DocType, p.ProductID, p.ProductCode," & _
             sqlInnerJoinTableProductName & ", pd.ProductDeptName, pg.ProductGroupName, pg.ProductGroupCode, pd.ProductDeptCode, g1.GroupOrdering, d1.DeptOrdering, b.SaleMode, sm.SaleModeName, sm.PositionPrefix, sm.PrefixText, SUM(b.Amount) AS Amount," & _
             "SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, SUM(c.SalePrice) AS SalePrice," & _
             " SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount " & strExportFieldToSelectSaleData & _
             "FROM ordertransaction  a " & strInnerReCreateCon & " inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & strExportTableToSelectSaleData & _
             " inner join orderdiscountdetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID " & _
             " left outer join Products p ON b.ProductID=p.ProductID" & _
             " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
             " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
             " left outer join DummyGroupOrdering_" & strTableId & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " & _
             " left outer join DummyDeptOrdering_" & strTableId & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
             " left outer join SaleMode sm ON b.SaleMode=sm.SaleModeID " & _
             " left outer join OrderProductLinkDetail ld ON b.OrderDetailID=ld.OrderDetailID AND b.TransactionID=ld.TransactionID AND b.ComputerID=ld.ComputerID " & _
             " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & _
             " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID IN (2,11) " & strReCreateCon & " GROUP BY ld.ProductID,a.TransactionStatusID, b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType,a.VATPercent, a.DocType, p.ProductID, p.ProductCode,p.ProductName, " & _
             " pd.ProductDeptName, pg.ProductGroupName, pg.ProductGroupCode, pd.ProductDeptCode, b.SaleMode, sm.SaleModeName, sm.PositionPrefix, sm.PrefixText, " & _
             " a.SaleDate, a.ShopID, pl.ProductLevelCode, pl.ProductLevelName "
        ' The statement groups by shop, sale date, product, product link, sale mode and status
        ' fields, giving one row per distinct combination with its amounts summed. Products,
        ' departments, groups, sale modes and shops are left joins, so a line with a missing
        ' product still appears with NULL names. ShopCode and ShopName come from ProductLevel
        ' matched on ShopID = ProductLevelID, and both ordering columns come from this run's
        ' scratch tables.
        dbUtil.sqlExecute(sql, objCnn)


        ' The second insert sums the Sale_ columns already stored in Summary_ProductReport. It
        ' does not need the export table join.
        If bIsExportSaleTransaction = True Then
            ' The column list uses the same eight Sale_ names as before, but the sources are now
            ' the stored per-shop columns rather than the export table.
            strExportFieldToInsertSaleData = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT, Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT "
            ' These sums carry no aliases. INSERT ... SELECT maps them by position, so their order
            ' must match the column list just above.
            strExportFieldToSelectSaleData = ", Sum(Sale_TotalRetailPriceBeforeVAT), Sum(Sale_TotalRetailPriceVAT), Sum(Sale_SalePriceBeforeVAT), Sum(Sale_SalePriceVAT), Sum(Sale_DiscountPriceBeforeVAT), Sum(Sale_DiscountPriceVAT), Sum(Sale_ServiceChargeBeforeVAT), Sum(Sale_ServiceChargeVAT) "
        Else
            ' With export off, both lists lose the Sale_ names together, and the new rows keep the
            ' column default of 0.
            strExportFieldToInsertSaleData = ""
            strExportFieldToSelectSaleData = ""
        End If

        'insert data summary product all
        sql = "Insert INTO Summary_ProductReportAll" & _
             "(SaleDate, ProductLinkID,TransactionStatusID, OtherFoodName, " & _
             " OrderStatusID, ProductSetType, VATType, VATPercent, DocType, ProductID, ProductCode, ProductName, " & _
             " ProductDeptName, ProductGroupName, ProductGroupCode, ProductDeptCode, GroupOrdering, DeptOrdering, " & _
             " SaleMode, SaleModeName, PositionPrefix, PrefixText, Amount, TotalPrice, TotalRetailPrice, " & _
             " SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, VoucherDiscount, OtherPercentDiscount, " & _
             " EachProductOtherDiscount, PricePromotionDiscount" & strExportFieldToInsertSaleData & _
             ") select SaleDate, ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, " & _
             "VATType, VATPercent, DocType, ProductID, ProductCode, " & _
             " ProductName, ProductDeptName, ProductGroupName, ProductGroupCode,ProductDeptCode,GroupOrdering,DeptOrdering,SaleMode,SaleModeName,PositionPrefix, " & _
             " PrefixText,SUM(Amount),SUM(TotalPrice),SUM(TotalRetailPrice),SUM(SalePrice) AS SalePrice, " & _
             "SUM(MemberDiscount) AS MemberDiscount, " & _
             " SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, " & _
             "SUM(VoucherDiscount) AS VoucherDiscount, " & _
             " SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
             " SUM(PricePromotionDiscount) AS PricePromotionDiscount " & strExportFieldToSelectSaleData & _
             " From Summary_ProductReport a Where 0=0 " & If(reportKeyForPrepareData <> "", " AND a.SaleDate IN (Select rc.SaleDate From ReportSummaryForReCreateSummary rc Where 1=1 " & strReCreateCon & ")", strSaleDateCon) & _
             " Group By SaleDate, ProductLinkID, TransactionStatusID, OtherFoodName, OrderStatusID, ProductSetType, VATType, VATPercent, DocType, ProductID, " & _
             " ProductCode, ProductName, ProductDeptName, ProductGroupName, ProductGroupCode,ProductDeptCode,GroupOrdering,DeptOrdering,SaleMode, " & _
             " SaleModeName,PositionPrefix,PrefixText"
        ' This must run after the per-shop insert because it reads those rows. Grouping drops
        ' ShopID, so shops are summed together. For example, if shop 1 sold Amount 3 and shop 2
        ' sold Amount 2 of one product on one date with equal other keys, the all-shops row gets
        ' 5. With a key, the subquery picks source rows by SaleDate only, so every shop's rows for
        ' a queued date are summed, not only the queued shops.
        dbUtil.sqlExecute(sql, objCnn)

        bIsCopyToActualSaleTable = True
        '===================================================================================================
        'update data
        'change GroupOrdering,DeptOrdering
        'product report
        If bIsCopyToActualSaleTable = False Then
            sqlGenTable = "SELECT DISTINCT d.GroupOrdering, d.ProductGroupCode FROM summary_productreportall s, DummyGroupOrdering_" & strTableId & " d WHERE s.ProductGroupCode = d.ProductGroupCode AND d.GroupOrdering <> s.Groupordering "
            dt = dbUtil.List(sqlGenTable, objCnn)

            For intId = 0 To dt.Rows.Count - 1
                sqlGenTable = "Update Summary_ProductReportAll" & " Set GroupOrdering = " & dt.Rows(intId)("GroupOrdering") & _
                " Where ProductGroupCode = '" & dt.Rows(intId)("ProductGroupCode") & "' "
                dbUtil.sqlExecute(sqlGenTable, objCnn)


                sqlGenTable = "Update Summary_ProductReport" & " Set GroupOrdering = " & dt.Rows(intId)("GroupOrdering") & _
                " Where ProductGroupCode = '" & dt.Rows(intId)("ProductGroupCode") & "' "
                dbUtil.sqlExecute(sqlGenTable, objCnn)
            Next

            sqlGenTable = "SELECT DISTINCT d.DeptOrdering, d.ProductDeptCode FROM summary_productreportall s, DummyDeptOrdering_" & strTableId & " d WHERE s.ProductDeptCode = d.ProductDeptCode AND d.deptordering <> s.deptordering "
            dt = dbUtil.List(sqlGenTable, objCnn)

            For intId = 0 To dt.Rows.Count - 1
                sqlGenTable = "Update Summary_ProductReportAll" & " Set DeptOrdering = " & dt.Rows(intId)("DeptOrdering") & " Where ProductDeptCode = '" & dt.Rows(intId)("ProductDeptCode") & "'"
                dbUtil.sqlExecute(sqlGenTable, objCnn)


                sqlGenTable = "Update Summary_ProductReport" & " Set DeptOrdering = " & dt.Rows(intId)("DeptOrdering") & " Where ProductDeptCode = '" & dt.Rows(intId)("ProductDeptCode") & "'"
                dbUtil.sqlExecute(sqlGenTable, objCnn)
            Next
        End If
        ' The scratch ordering tables are dropped by this run's suffix once both inserts have
        ' copied the ordering values.
        dbUtil.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & strTableId, objCnn)
        dbUtil.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & strTableId, objCnn)

        Return True
    End Function

    ''' <summary>
    ''' This builds the export split for the same range the summary rebuild uses. It hands the range
    ''' to the shared per-shop runner as report type 19.
    ''' </summary>
    Private Shared Sub CreateExportSaleTransactionForGenSummaryData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String)
        Dim strSqlCmd As String
        Dim dt As DataTable
        Dim StrMaxSaleDate As String
        Dim StrMinSaleDate As String

        ' With a key, the range is taken from the queue table. Without one, the caller's StartDate
        ' and EndDate are passed on unchanged.
        If reportKeyForPrepareData <> "" Then
            ' The range covers every SaleDate stored under the key, of any report type. It is not
            ' limited to report type 1.
            strSqlCmd = "Select Max(SaleDate) as MaxSaleDate, Min(SaleDate) as MinSaleDate From ReportSummaryForReCreateSummary Where ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' "
            dt = dbUtil.List(strSqlCmd, objCnn)
            If dt.Rows.Count = 0 Then
                ' With no result row at all, both ends fall back to the current time formatted by
                ' FormatDateForMySQL.
                StrMinSaleDate = FormatDateForMySQL(Now)
                StrMaxSaleDate = FormatDateForMySQL(Now)
            Else
                ' MIN and MAX without GROUP BY still return one row when no key rows match, with
                ' NULLs in it. Those NULLs fall back to the current time.
                If IsDBNull(dt.Rows(0)("MinSaleDate")) Then dt.Rows(0)("MinSaleDate") = Now
                If IsDBNull(dt.Rows(0)("MaxSaleDate")) Then dt.Rows(0)("MaxSaleDate") = Now

                StrMinSaleDate = FormatDateForMySQL(dt.Rows(0)("MinSaleDate"))
                StrMaxSaleDate = FormatDateForMySQL(dt.Rows(0)("MaxSaleDate"))
            End If
        Else
            ' These keep the caller's form, which may be empty, while the key branch formats its
            ' bounds with FormatDateForMySQL.
            StrMinSaleDate = StartDate
            StrMaxSaleDate = EndDate
        End If
        ' The runner gets a single continuous range from the minimum to the maximum date. For
        ' example, queued days 3 and 10 of a month also cover days 4 to 9, even if those days are
        ' not queued.
        PreGenSummaryDataProcessForSelectShop(dbUtil, objCnn, 1, CStr(REPORTTYPE_CALCULATESALEDATAFOREXPORT), "", StrMinSaleDate, StrMaxSaleDate)
    End Sub
#End Region

End Class
