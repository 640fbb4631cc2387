Imports MySql.Data.MySqlClient

Partial Public Class PreGenSQL

    ''' <summary>
    ''' Rebuilds Summary_ProductReport_StockOnly: makes sure the table, VAT columns and indexes
    ''' exist, clears the target rows, then inserts per-product sums from transactions with status
    ''' 11. Whether the before-VAT figures are filled depends on a program property read at the
    ''' start, which must equal 1 to fill them.
    ''' </summary>
    Public Shared Function GenSummary_ProductReport_StockOnly(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        'Add new fields for Summary_ProductReport_StockOnly
        Dim blnNeedSaleBFVATField As Boolean = pRoMiSeProgramProperty.ProgramPropertyFunction.GetProgramPropertyValueInDB(dbUtil, objCnn, 9, 1, 5, 0) = 1

        Dim SQL As String

        ' A view of this name is dropped first so the status check sees only a real table and a
        ' missing one is created.
        SQL = "drop view if exists Summary_ProductReport_StockOnly"
        dbUtil.sqlExecute(SQL, objCnn)

        SQL = "SHOW TABLE STATUS WHERE NAME='Summary_ProductReport_StockOnly'"
        Dim rTable As DataTable = dbUtil.List(SQL, objCnn)

        ' No status row means the table is absent; it is created and, since it starts empty, the
        ' dates are cleared so the whole history is loaded.
        If rTable.Rows.Count = 0 Then
            SQL = "Create Table Summary_ProductReport_StockOnly (SaleDate datetime, ShopID int, ShopCode varchar(20), ShopName varchar(100), ProductLinkID int, TransactionStatusID tinyint, OtherFoodName varchar(200), OrderStatusID tinyint, ProductSetType smallint, VATType tinyint, DocType smallint, ProductID int, ProductCode varchar(20), ProductName varchar(200), ProductName1 varchar(200), ProductDesp varchar(255), ProductDeptName varchar(100), ProductGroupName varchar(100), ProductGroupCode varchar(20), ProductDeptCode varchar(20), GroupOrdering int, DeptOrdering int, SaleMode tinyint, SaleModeName varchar(100), PositionPrefix varchar(20), PrefixText varchar(20), Amount decimal(18,4), TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4)) ENGINE = InnoDB "
            dbUtil.sqlExecute(SQL, objCnn)

            StartDate = ""
            EndDate = ""

        Else

            ' An existing table on another engine is converted to InnoDB.
            If UCase(rTable.Rows(0).Item("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly Engine = 'INNODB'", objCnn)
            End If

        End If

        ' Sale_SalePriceBeforeVAT stands for all eight before-VAT and VAT columns, which are added
        ' together; they are added whether or not the property asks for them, and stay 0 when it
        ' does not.
        Dim bIsBFVATFieldExist As Boolean = POSDBSQLFront.POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "Summary_ProductReport_StockOnly", "Sale_SalePriceBeforeVAT")

        If bIsBFVATFieldExist = False Then
            'Total retail value before VAT adjust
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            'Total retail VAT
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            'Sale value before VAT adjust
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0'", objCnn)
            'Sale VAT
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            'Discount value before VAT adjust
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            'Discount VAT
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)

            'ServiceCharge value before VAT adjust
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_ServiceChargeBeforeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)
            'ServiceCharge VAT
            dbUtil.sqlExecute("ALTER Table Summary_ProductReport_StockOnly ADD Sale_ServiceChargeVAT decimal(20,4) NOT NULL DEFAULT '0' ", objCnn)


        End If

        ' Index errors, such as an existing index name, are ignored; an error on the first
        ' statement skips the second.
        Try
            dbUtil.sqlExecute("alter table `Summary_ProductReport_StockOnly` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_ProductReport_StockOnly` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        ' Alias a is OrderTransaction in the insert and the summary table in the delete, so the
        ' same SaleDate bounds serve both. Dates are appended as raw SQL text.
        Dim OrderWhere As String = ""

        If StartDate <> "" Then OrderWhere += " AND a.SaleDate >= " + StartDate
        If EndDate <> "" Then OrderWhere += " AND a.SaleDate <= " + EndDate

        If reportKeyForPrepareData <> "" Then
            ' With a key, the shared helper clears this report type's rows using the SaleDate and
            ' ShopID columns; the dates are not used.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_STOCKDATA, "SaleDate", "ShopID", New String() {"Summary_ProductReport_StockOnly"})
        Else
            ' Without a key, the 0=0 start lets the date clauses be appended; with no dates every
            ' row is deleted.
            SQL = "Delete a From Summary_ProductReport_StockOnly a Where 0=0 " + OrderWhere
            dbUtil.sqlExecute(SQL, objCnn)

        End If

        Dim innerSql As String
        Dim rcCondition As String

        If reportKeyForPrepareData <> "" Then
            ' Restricts orders to the shop and date pairs stored under this key and report type in
            ' ReportSummaryForReCreateSummary.
            innerSql = " INNER JOIN ReportSummaryForReCreateSummary rc ON  rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            rcCondition = " AND rc.ReCreateKey = '" + pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) + "' AND  rc.ReportTypeID = " + CStr(REPORTTYPE_STOCKDATA) + " "

        Else
            innerSql = " "
            rcCondition = " " + OrderWhere
        End If

        Dim strNewBFVAT_insertField, strNewBFVAT_fromjoinkey, strNewBFVAT_selectField As String

        ' All three fragments are empty when the flag is off, leaving the insert without the eight
        ' VAT columns, which then keep their default of 0.
        If blnNeedSaleBFVATField Then
            'need Before VAT field
            strNewBFVAT_insertField = ", Sale_TotalRetailPriceBeforeVAT, Sale_TotalRetailPriceVAT, Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, Sale_DiscountPriceBeforeVAT, Sale_DiscountPriceVAT, Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT "

            ' As an inner join, this keeps only order details that have a matching
            ' Export_Sale_OrderDetail row by transaction, computer and detail ID, so turning the
            ' flag on can leave out details with no such row.
            strNewBFVAT_fromjoinkey = " INNER JOIN Export_Sale_OrderDetail sod ON b.TransactionID = sod.TransactionID AND b.ComputerID = sod.ComputerID AND b.OrderDetailID = sod.OrderDetailID"

            strNewBFVAT_selectField = ", Sum(sod.TotalRetailPriceBeforeVAT) as Sale_TotalRetailPriceBeforeVAT, Sum(sod.TotalRetailPriceVAT) as Sale_TotalRetailPriceVAT, " & _
                    " Sum(sod.SalePriceBeforeVAT) as Sale_SalePriceBeforeVAT, Sum(sod.SalePriceVAT) as Sale_SalePriceVAT, " & _
                    " Sum(sod.DiscountPriceBeforeVAT) as Sale_DiscountPriceBeforeVAT, Sum(sod.DiscountPriceVAT) as Sale_DiscountPriceVAT, " & _
                    " Sum(sod.ServiceChargeBeforeVAT) as Sale_ServiceChargeBeforeVAT, Sum(sod.ServiceChargeVAT) as Sale_ServiceChargeVAT "

        Else
            'dont need Before VAT value
            strNewBFVAT_insertField = ""
            strNewBFVAT_fromjoinkey = ""
            strNewBFVAT_selectField = ""

        End If

        ' Sums order detail and discount figures per product, link product, statuses, VAT and
        ' document type, sale mode, date and shop. Only transactions with status 11 and a receipt
        ' above 0 are read, and ProductSetType -1, -3, 14 and 16 are left out. TotalRetailPrice
        ' takes the retail price for set types of 0 or more, the sale price for -4, and 0 for
        ' other negative types, so a type -2 line adds nothing to it.
        SQL = "INSERT INTO Summary_ProductReport_StockOnly(SaleDate, ShopID, ShopCode, ShopName, ProductLinkID, " + _
                "TransactionStatusID, OtherFoodName, OrderStatusId, ProductSetType, VATType, DocType, " + _
                "ProductID, ProductCode, ProductName, ProductName1, ProductDesp, ProductDeptName, ProductGroupName, ProductGroupCode, " + _
                "ProductDeptCode, GroupOrdering, DeptOrdering, SaleMode, SaleModeName, PositionPrefix, PrefixText, Amount, " + _
                "TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, CouponDiscount, " + _
                "VoucherDiscount, OtherPercentDiscount, EachProductOtherDiscount, PricePromotionDiscount" + strNewBFVAT_insertField + ") SELECT a.SaleDate, a.ShopID, pl.ProductLevelCode As ShopCode, pl.ProductLevelName As ShopName, " + _
                "ld.ProductID As ProductLinkID, a.TransactionStatusID, " + _
                " b.OtherFoodName, b.OrderStatusID, b.ProductSetType, b.VATType, a.DocType, " + _
                "p.ProductID, p.ProductCode, p.ProductName, p.ProductName1, p.ProductDesp, " + _
                " pd.ProductDeptName, pg.ProductGroupName, pg.ProductGroupCode, pd.ProductDeptCode, g1.GroupOrdering, d1.DeptOrdering, b.SaleMode, " + _
                " sm.SaleModeName, sm.PositionPrefix, sm.PrefixText, SUM(b.Amount) AS Amount, " + _
                "SUM(c.TotalPrice) AS TotalPrice, " + _
                " SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice, " + _
                "SUM(c.SalePrice) AS SalePrice, " + _
                " SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, " + _
                "SUM(c.CouponDiscount) AS CouponDiscount, " + _
                " SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, " + _
                " SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, " + _
                "SUM(c.PricePromotionDiscount) AS PricePromotionDiscount " + strNewBFVAT_selectField + _
                "FROM OrderTransaction a " + _
                innerSql + _
                " INNER JOIN OrderDetail b ON a.TransactionID = b.TransactionID AND a.ComputerID = b.ComputerID " + strNewBFVAT_fromjoinkey + _
                " INNER JOIN OrderDiscountDetail c ON b.TransactionID = c.TransactionID AND b.ComputerID = c.ComputerID AND b.OrderDetailID = c.OrderDetailID " + _
                " LEFT OUTER JOIN Products p ON b.ProductID = p.ProductID LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " + _
                " LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " + _
                "LEFT OUTER JOIN DummyGroupOrdering g1 on pg.ProductGroupCode = g1.ProductGroupCode " + _
                " LEFT OUTER JOIN DummyDeptOrdering d1 ON pd.ProductDeptCode = d1.ProductDeptCode" + _
            " LEFT OUTER JOIN SaleMode sm ON b.SaleMode = sm.SaleModeID " + _
                " LEFT OUTER JOIN OrderProductLinkDetail ld ON b.OrderDetailID = ld.OrderDetailID AND b.TransactionID = ld.TransactionID AND " + _
                " b.ComputerID = ld.ComputerID LEFT OUTER JOIN ProductLevel pl ON a.ShopID=pl.ProductLevelID" + _
                " WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,14,16) AND a.TransactionStatusID = 11 " + _
                rcCondition + _
                " GROUP BY ld.ProductID, a.TransactionStatusID, " + _
                "b.OtherFoodName, b.OrderStatusID, b.ProductSetType, b.VATType, a.DocType, p.ProductID, " + _
                " p.ProductCode, p.ProductName, p.ProductName1, " + _
                "p.ProductDesp, pd.ProductDeptName, pg.ProductGroupName, pg.ProductGroupCode, pd.ProductDeptCode, " + _
                " b.SaleMode, sm.SaleModeName, sm.PositionPrefix, sm.PrefixText, a.SaleDate, a.ShopID, pl.ProductLevelCode, pl.ProductLevelName "

        dbUtil.sqlExecute(SQL, objCnn)

        ' Returns True without checking the insert's result.
        Return True

    End Function
    ''' <summary>
    ''' Rebuilds Summary_KDSProcessData: average seconds per unit from start to finish, per sale
    ''' date, shop, product and hour, taken from OrderProcessDetail rows with ProcessStatus 1 and
    ''' from KDS_OrderProcessDetail rows with KDSStatus 2 at KDSStep 1.
    ''' </summary>
    Public Shared Function GenSummary_KDSOrderProcessData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                          ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim SQL As String

        ' Dropping a view of this name lets the status check below find only a real table.
        dbUtil.sqlExecute("drop view if exists Summary_KDSProcessData", objCnn)

        Dim rTable As DataTable
        Dim strOPTableJoin As String
        Dim strKOPTableJoin As String

        SQL = "SHOW TABLE STATUS WHERE NAME='Summary_KDSProcessData'"
        rTable = dbUtil.List(SQL, objCnn)

        ' A new table is empty, so the dates are cleared and every order date is summarised.
        If rTable.Rows.Count = 0 Then
            SQL = "Create Table Summary_KDSProcessData (SaleDate datetime, ShopID int, ProductID int, Hourly int, AvgTime decimal(18,4)) ENGINE = InnoDB "
            dbUtil.sqlExecute(SQL, objCnn)

            StartDate = ""
            EndDate = ""

        Else

            If UCase(rTable.Rows(0).Item("Engine")) <> "INNODB" Then
                dbUtil.sqlExecute("ALTER Table Summary_KDSProcessData Engine = 'INNODB'", objCnn)
            End If

        End If

        ' Index errors are ignored so repeated runs continue.
        Try
            dbUtil.sqlExecute("alter table `Summary_KDSProcessData` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_KDSProcessData` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try

        Dim OrderWhere As String = ""

        ' OrderDate is left unqualified because both source tables have it, so one filter string
        ' fits both halves of the UNION. The delete below applies the same bounds to the summary's
        ' SaleDate.
        If StartDate <> "" Then OrderWhere += " AND OrderDate >= " + StartDate
        If EndDate <> "" Then OrderWhere += " AND OrderDate <= " + EndDate

        If reportKeyForPrepareData <> "" Then
            ' With a key, the shared helper clears this report type's rows by SaleDate and ShopID.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_KDSPROCESSDATA, "SaleDate", "ShopID", New String() {"Summary_KDSProcessData"})
        Else
            SQL = "Delete From Summary_KDSProcessData Where 0=0 "
            If StartDate <> "" Then SQL += " AND SaleDate >= " + StartDate
            If EndDate <> "" Then SQL += " AND SaleDate <= " + EndDate
            dbUtil.sqlExecute(SQL, objCnn)

        End If

        If reportKeyForPrepareData <> "" Then
            ' Two join strings are needed because the shop column is ProductLevelID in
            ' OrderProcessDetail and ShopID in KDS_OrderProcessDetail; both bind rc to the order
            ' date.
            strOPTableJoin = " INNER JOIN ReportSummaryForReCreateSummary rc ON  rc.ShopID = op.ProductLevelID AND rc.SaleDate = op.OrderDate "
            strKOPTableJoin = " INNER JOIN ReportSummaryForReCreateSummary rc ON  rc.ShopID = op.ShopID AND rc.SaleDate = op.OrderDate "
            ' SQL holds the rc filter for now; the insert built below reads it twice, once per
            ' half, before it is overwritten with the full statement.
            SQL = " AND rc.ReCreateKey = '" + pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) + "' AND  rc.ReportTypeID = " + REPORTTYPE_KDSPROCESSDATA.ToString + " "

        Else
            strOPTableJoin = " "
            strKOPTableJoin = ""
            SQL = " " + OrderWhere
        End If

        ' Each row's elapsed seconds are divided by its ProductAmount, summed, divided by the row
        ' count and cast to an integer: rows of 120 s for 2 units and 90 s for 1 unit give (60 +
        ' 90) / 2 = 75. The submit or KDS start hour sets Hourly. UNION, not UNION ALL, collapses
        ' identical rows, including one that both sources produce alike.
        SQL = "INSERT INTO Summary_KDSProcessData(SaleDate, ShopID, ProductID, Hourly, AvgTime) Select OrderDate as SaleDate, op.ProductLevelID As ShopID, ProductID, HOUR(SubmitOrderDateTime) As Hourly, " + _
               " CAST(SUM(TIME_TO_SEC(TIMEDIFF(FinishDateTime,SubmitOrderDateTime))/ProductAmount)/COUNT(*) AS SIGNED) As AvgTime " + _
                "From OrderProcessDetail op " + strOPTableJoin + _
                "Where ProcessStatus=1 AND ProductID > 0 " + _
                SQL + _
                "Group By op.ProductLevelID, ProductID, HOUR(SubmitOrderDateTime), OrderDate  UNION  " + _
                "SELECT OrderDate as SaleDate, op.ShopID, ProductID, Hour(KDSStartTime) as Hourly,  CAST(SUM(TIME_TO_SEC(TIMEDIFF(KDSFinishTime,KDSStartTime))/ProductAmount)/COUNT(*) AS SIGNED) AS AvgTime " + _
                "FROM KDS_OrderProcessDetail op " + strKOPTableJoin + _
                "WHERE KDSStatus =2 AND KDSStep = 1 " + _
                SQL + _
                "Group By OrderDate, op.ShopID, ProductID, Hour(KDSStartTime) "



        ' Unlike the stock method, the result depends on sqlExecute: True only when it returns a
        ' non-zero value.
        Return dbUtil.sqlExecute(SQL, objCnn) <> 0
    End Function

End Class
