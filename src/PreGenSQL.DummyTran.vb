' Rebuilds two flat reporting tables from the live order tables. DummyTran gets order-line rows
' joined with discounts, product, department, group, shop, table and zone. DummyTranPayment gets
' one row per matching payment line joined with its transaction, shop and pay type. Each table
' goes through the same fixed sequence: drop a same-named view, create the table or switch it to
' InnoDB, add the exempt-VAT column if it is missing, try to add indexes, delete the rows about to
' be regenerated, then INSERT ... SELECT fresh rows. Rows are selected either by a recreate key
' matched through ReportSummaryForReCreateSummary or by an optional SaleDate range, and a
' non-empty key takes precedence over the dates.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Partial Public Class PreGenSQL


    ''' <summary>
    ''' Returns True on success and never returns False, because errors inside the Try are logged
    ''' and rethrown. StartDate and EndDate are pasted into the SQL unchanged, so each must be a
    ''' complete SQL expression such as a quoted date literal, or empty for an open bound. All
    ''' statements run through dbUtil on objCnn, and no transaction is opened here.
    ''' </summary>
    Public Shared Function GenSummary_DummyTranAndDummyTranPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim condStr As String
        Dim dt As DataTable
        Dim sqlScript As String = ""
        Dim joinTableTran As String
        Dim whereCond As String
        ' sTemp names the current step, so the error log at the end can say which stage failed.
        Dim sTemp As String = ""

        ' SHOW TABLE STATUS lists views as well as tables. Dropping any view named DummyTran first
        ' means the check below can only match a real table. This call is outside the Try, so a
        ' failure here is not logged by this method.
        dbUtil.sqlExecute("drop view if exists DummyTran", objCnn)
        Try

            ' ***** Create Table and Clear Target Data for Generate Data
            sTemp = "Check DummyTran"
            sqlScript = "SHOW TABLE STATUS WHERE NAME='DummyTran'"
            ' Returns one row for a matching table in the current database; its Engine column is
            ' read in the Else branch below.
            dt = dbUtil.List(sqlScript, objCnn)

            ' No row means the table does not exist yet and is created with the full column set,
            ' including TransactionExemptVAT.
            If dt.Rows.Count = 0 Then
                sTemp = "Create Table DummyTran"
                sqlScript = "Create Table DummyTran (" & _
                            "ShopID int NOT NULL DEFAULT '0', " & _
                            "ShopCode varchar(10) NULL, " & _
                            "ShopName varchar(50) NULL,  " & _
                            "ShopOrdering int NOT NULL DEFAULT '0',  " & _
                            "TransactionID int NOT NULL DEFAULT '0', " & _
                            "ComputerID int NOT NULL DEFAULT '0', " & _
                            "OrderDetailID int NULL, " & _
                            "SaleDate date NULL,  " & _
                            "DocType int NOT NULL DEFAULT '0', " & _
                            "ReceiptID int NOT NULL DEFAULT '0', " & _
                            "ReceiptMonth tinyint NOT NULL DEFAULT '0', " & _
                            "ReceiptYear smallint NOT NULL DEFAULT '0',  " & _
                            "SessionID int NOT NULL DEFAULT '0', " & _
                            "CloseComputerID int NOT NULL DEFAULT '0', " & _
                            "OpenTime datetime NULL, " & _
                            "CloseTime datetime NULL,  " & _
                            "VoidTime datetime NULL, " & _
                            "openStaffID int NOT NULL DEFAULT '0', " & _
                            "PaidStaffID int NOT NULL DEFAULT '0', " & _
                            "VoidStaffID int NOT NULL DEFAULT '0',  " & _
                            "VoidReason text NULL, " & _
                            "TransactionStatusID smallint NOT NULL DEFAULT '0', " & _
                            "TransactionVATable decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "TransactionVAT decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "ServiceCharge decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "TransactionExemptVAT decimal(18,4),  " & _
                            "OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "VATType tinyint NULL , " & _
                            "NoCustomer smallint NOT NULL DEFAULT '0',  " & _
                            "ProductID int NULL, " & _
                            "OtherFoodName varchar(50) NULL, " & _
                            "ProductSettype int NULL, " & _
                            "OrderStatusID smallint NULL, " & _
                            "Amount decimal(18,4) NULL,  " & _
                            "Price decimal(18,4) NULL, " & _
                            "RetailPrice decimal(18,4) NULL , " & _
                            "SalePrice decimal(18,4) NULL,  " & _
                            "TotalPrice decimal(18,4) NULL, " & _
                            "TotalRetailPrice decimal(18,4) NULL, " & _
                            "MemberDiscount decimal(18,4) NULL, " & _
                            "StaffDiscount decimal(18,4) NULL,  " & _
                            "CouponDiscount decimal(18,4) NULL, " & _
                            "VoucherDiscount decimal(18,4) NULL, " & _
                            "OtherPercentDiscount decimal(18,4) NULL,  " & _
                            "EachProductOtherDiscount decimal(18,4) NULL, " & _
                            "PricePromotionDiscount decimal(18,4) NULL, " & _
                            "MemberDiscountID int NOT NULL DEFAULT '0',  " & _
                            "MemberPriceDiscountID int NOT NULL DEFAULT '0', " & _
                            "StaffDiscountID int NOT NULL DEFAULT '0', " & _
                            "CouponDiscountID int NOT NULL DEFAULT '0',  " & _
                            "CouponDiscountTypeID int NOT NULL DEFAULT '0', " & _
                            "MemberPriceGroupID int NOT NULL DEFAULT '0', " & _
                            "StaffPriceGroupID int NOT NULL DEFAULT '0',  " & _
                            "TableID int NULL, " & _
                            "TableName varchar(100) NULL, " & _
                            "ZoneID int NULL, " & _
                            "ZoneName varchar(50) NULL,  " & _
                            "PromotionPriceID int NULL, " & _
                            "PromotionNPriceID int NULL, " & _
                            "NewProductID int NULL, " & _
                            "ProductCode varchar(50) NULL,  " & _
                            "ProductName varchar(100) NULL, " & _
                            "ProductDeptCode varchar(50) NULL, " & _
                            "ProductDeptName varchar(100) NULL,  " & _
                            "ProductGroupCode varchar(50) NULL, " & _
                            "ProductGroupName varchar(100) NULL, " & _
                            "ParentOrderDetailID int NULL  " & _
                            ") ENGINE=InnoDB; "
                dbUtil.sqlExecute(sqlScript, objCnn)
                ' A freshly created table is empty, so both bounds are cleared and the date-range
                ' path copies all history. condStr is built from these variables below, so the
                ' cleared bounds also carry over to the payment step.
                StartDate = ""
                EndDate = ""
            Else
                ' set type to InnoDB
                If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then dbUtil.sqlExecute("ALTER Table DummyTran Engine = 'INNODB'", objCnn)
            End If

            ' add Transaction Exempt VAT
            If IsFieldNameExist(dbUtil, objCnn, "DummyTran", "TransactionExemptVAT") = False Then
                ' Only older tables created without this column need it added; new tables already
                ' have it from the CREATE above.
                dbUtil.sqlExecute("ALTER Table DummyTran Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
            End If

            ' create Index for query
            Try
                ' Adding an index that already exists raises an error, and the empty Catch lets
                ' later runs carry on past these statements.
                dbUtil.sqlExecute("alter table `DummyTran` add index `SaleDateIndex` (`SaleDate`)", objCnn)
                dbUtil.sqlExecute("alter table `DummyTran` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
                dbUtil.sqlExecute("alter table `DummyTran` add index `TransactionIndex` (`TransactionID`, `ComputerID`)", objCnn)

            Catch ex As Exception
            End Try

            ' make condition.
            condStr = ""
            ' With only StartDate set, condStr becomes " AND SaleDate >= " followed by that value;
            ' with both empty it stays "" and no date filter applies.
            If StartDate <> "" Then condStr = condStr & " AND SaleDate >= " & StartDate
            If EndDate <> "" Then condStr = condStr & " AND SaleDate <= " & EndDate

            If reportKeyForPrepareData <> "" Then
                ' Key path: the date range is ignored here. The helper receives the report type,
                ' the date and shop column names, and the target table, and clears the rows tied
                ' to this key.
                DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_DUMMTRANSANDPAYMENTDATA, "SaleDate", "ShopID", "DummyTran")
            Else
                ' The delete takes the same range as the copy below, either bound open.
                sqlScript = "Delete From DummyTran Where 1=1 " & condStr
                ' With both bounds empty the statement is "Delete From DummyTran Where 1=1 ",
                ' which empties the table before the full reload.
                dbUtil.sqlExecute(sqlScript, objCnn)
            End If

            ' make Condition for Date for non deleted transaction
            If reportKeyForPrepareData <> "" Then
                ' The INNER JOIN keeps only transactions whose ShopID and SaleDate pair is
                ' recorded for the key. This joins to ordertransaction directly, so the order-line
                ' LEFT JOINs that follow still apply.
                joinTableTran = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                                " rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
                ' The key goes through ReplaceSuitableStringForSQL before it is quoted into the
                ' literal. Filtering on ReportTypeID keeps rows recorded for other report types
                ' out.
                whereCond = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                " rc.ReportTypeID = " & REPORTTYPE_DUMMTRANSANDPAYMENTDATA & _
                                " "
            Else
                joinTableTran = " "
                ' condStr, when not empty, begins with " AND", so it can follow the "Where 1=1" of
                ' the SELECT directly.
                whereCond = " " & condStr
            End If


            ' Copy the source rows of the key or of the range to the destination table
            Dim vatField As String = ""
            ' Source databases without TransactionExemptVAT on OrderTransaction still load, with 0
            ' written in its place.
            If IsFieldNameExist(dbUtil, objCnn, "OrderTransaction", "TransactionExemptVAT") = True Then
                ' vatField is appended after ParentOrderDetailID, so TransactionExemptVAT must
                ' stay last in the INSERT column list to keep the positions aligned.
                vatField = vatField & ", a.TransactionExemptVAT as TransactionExemptVAT "
            Else
                vatField = vatField & ", 0 as TransactionExemptVAT "
            End If
            sTemp = "Insert Data To DummyTran"
            ' INSERT ... SELECT matches columns by position, not alias. For example,
            ' pl.ProductLevelName AS ProductLevelName still lands in ShopName, and the two lists
            ' must be edited in step. NewProductID uses p.TakeAway when it is above 1, else
            ' p.ProductID: TakeAway 57 with ProductID 12 gives 57, while TakeAway 0 or 1 gives 12.
            ' ParentOrderDetailID prefers aa.OrderLinkID, then bb.OrderLinkID, then 0.
            sqlScript = "INSERT INTO DummyTran(ShopID, ShopCode, ShopName, ShopOrdering, TransactionID, " & _
                 "ComputerID, OrderDetailID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, " & _
                 "SessionID, CloseComputerID, OpenTime, CloseTime, VoidTime, OpenStaffID, PaidStaffID, " & _
                 "VoidStaffID, VoidReason, TransactionStatusID, TransactionVATAble, TransactionVAT, " & _
                 "TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, OtherAmountDiscount, VATType, " & _
                 "NoCustomer, ProductID, OtherFoodName, ProductSetType, OrderStatusID, Amount, Price, " & _
                 "RetailPrice, SalePrice, TotalPrice, TotalRetailPrice, MemberDiscount, StaffDiscount, " & _
                 "CouponDiscount, VoucherDiscount, OtherPercentDiscount, EachProductOtherDiscount, " & _
                 "PricePromotionDiscount, MemberDiscountID, MemberPriceDiscountID, StaffDiscountID, " & _
                 "CouponDiscountID, CouponDiscountTypeID, MemberPriceGroupID, StaffPriceGroupID, " & _
                 "TableID, TableName, ZoneID, ZoneName, PromotionPriceID, PromotionNPriceID, NewProductID, " & _
                 "Productcode, ProductName, ProductDeptCode, ProductDeptName, ProductGroupCode, " & _
                 "ProductGroupName, ParentOrderDetailID, TransactionExemptVAT )  " & _
                 "SELECT a.ShopID AS ShopID,pl.ProductLevelCode AS ShopCode, pl.ProductLevelName AS ProductLevelName, " & _
                 " pl.ProductLevelOrder AS ShopOrdering,a.TransactionID AS TransactionID,a.ComputerID AS ComputerID, " & _
                 " b.OrderDetailID AS OrderDetailID,a.SaleDate AS SaleDate,a.DocType AS DocType,a.ReceiptID AS ReceiptID," & _
                 "a.ReceiptMonth AS ReceiptMonth, " & _
                 " a.ReceiptYear AS ReceiptYear,a.SessionID AS SessionID,a.CloseComputerID AS CloseComputerID,a.OpenTime AS OpenTime,a.CloseTime AS CloseTime, " & _
                 " a.VoidTime AS VoidTime,a.OpenStaffID AS OpenStaffID,a.PaidStaffID AS PaidStaffID,a.VoidStaffID AS VoidStaffID,a.VoidReason AS VoidReason, " & _
                 " a.TransactionStatusID AS TransactionStatusID,a.TransactionVATable AS TransactionVatable,a.TransactionVAT AS TransactionVAT, " & _
                 " a.TransactionExcludeVAT AS TransactionExcludeVAT,a.ServiceCharge AS ServiceCharge,a.ServiceChargeVAT AS ServiceChargeVAT, " & _
                 " a.OtherAmountDiscount AS OtherAmountDiscount,b.VATType AS VATType,a.NoCustomer AS NoCustomer,b.ProductID AS ProductID, " & _
                 " b.OtherFoodName AS OtherFoodName,b.ProductSetType AS ProductSetType,b.OrderStatusID AS OrderStatusID,b.Amount AS Amount, " & _
                 " b.Price AS Price,b.RetailPrice AS RetailPrice,c.SalePrice AS SalePrice,c.TotalPrice AS TotalPrice,c.TotalRetailPrice AS TotalRetailPrice, " & _
                 " c.MemberDiscount AS MemberDiscount,c.StaffDiscount AS StaffDiscount,c.CouponDiscount AS CouponDiscount,c.VoucherDiscount AS VoucherDiscount, " & _
                 " c.OtherPercentDiscount AS OtherPercentDiscount,c.EachProductOtherDiscount AS EachProductOtherDiscount, " & _
                 " c.PricePromotionDiscount AS PricePromotionDiscount,a.MemberDiscountID AS MemberDiscountID,a.MemberPriceDiscountID AS MemberPriceDiscountID, " & _
                 " a.StaffDiscountID AS StaffDiscountID,a.CouponDiscountID AS CouponDiscountID,a.CouponDiscountTypeID AS CouponDiscountTypeID, " & _
                 " a.MemberPriceGroupID AS MemberPriceGroupID,a.StaffPriceGroupID AS StaffPriceGroupID,a.TableID AS TableID,t.TableName AS TableName, " & _
                 " t.ZoneID AS ZoneID,tz.ZoneName AS ZoneName,b.PromotionPriceID AS PromotionPriceID,b.PromotionNPriceID AS PromotionNPriceID, " & _
                 " IF((p.TakeAway > 1),p.TakeAway,p.ProductID) AS NewProductID,p.ProductCode AS ProductCode,p.ProductName AS ProductName, " & _
                 " pd.ProductDeptCode AS ProductDeptCode,pd.ProductDeptName AS ProductDeptName,pg.ProductGroupCode AS ProductGroupCode, " & _
                 " pg.ProductGroupName AS ProductGroupName,IF((aa.OrderLinkID IS NOT NULL),aa.OrderLinkID, " & _
                 " IF((bb.OrderLinkID IS NOT NULL),bb.OrderLinkID,0)) AS ParentOrderDetailID " & vatField & _
                                    "FROM ((((((((((ordertransaction a " & joinTableTran & " LEFT JOIN orderdetail b ON(((a.TransactionID = b.TransactionID) " & _
                 "AND (a.ComputerID = b.ComputerID))))  LEFT JOIN orderdiscountdetail c ON(((b.OrderDetailID = c.OrderDetailID) " & _
                 "AND (b.ComputerID = c.ComputerID) AND (b.TransactionID = c.TransactionID))))  LEFT JOIN productlevel pl ON((a.ShopID = pl.ProductLevelID)))" & _
                 " LEFT JOIN products p ON((b.ProductID = p.ProductID)))  LEFT JOIN productdept pd ON((p.ProductDeptID = pd.ProductDeptID))) " & _
                 "LEFT JOIN productgroup pg ON((pd.ProductGroupID = pg.ProductGroupID)))  LEFT JOIN tableno t ON((a.TableID = t.TableID))) " & _
                 "LEFT JOIN tablezone tz ON((t.ZoneID = tz.ZoneID)))  LEFT JOIN orderspaproductsetlinkdetail aa ON(((b.OrderDetailID = " & _
                 "aa.OrderDetailID) AND (b.TransactionID = aa.TransactionID) AND  (b.ComputerID = aa.ComputerID)))) " & _
                 "LEFT JOIN orderproductlinkdetail bb ON(((b.OrderDetailID = bb.OrderDetailID) AND  (b.TransactionID = bb.TransactionID) " & _
                 "AND (b.ComputerID = bb.ComputerID)))) " & _
                 "Where 1=1 " & whereCond
            ' Every join is a LEFT JOIN, so a transaction with no order lines still produces one
            ' row with NULL line, product and discount columns. Any extra matching discount or
            ' link row adds another output row for the same order line.
            dbUtil.sqlExecute(sqlScript, objCnn)

            ' *** Paydetail

            ' ***** Create Table and Clear Target Data for Generate Data
            sTemp = "Check DummyTranPayment"
            ' Same reason as for DummyTran: removing a view of this name keeps SHOW TABLE STATUS
            ' from matching it as a table.
            dbUtil.sqlExecute("drop view if exists DummyTranPayment", objCnn)
            sqlScript = "SHOW TABLE STATUS WHERE NAME='DummyTranPayment'"
            dt = dbUtil.List(sqlScript, objCnn)

            ' The table is created with its own column set, and PayTypeName allows up to 500
            ' characters.
            If dt.Rows.Count = 0 Then
                sTemp = "Create Table DummyTranPayment"
                sqlScript = "Create Table DummyTranPayment (" & _
                            "ShopID int NOT NULL DEFAULT '0', " & _
                            "ShopOrdering int NOT NULL DEFAULT '0', " & _
                            "ShopCode varchar(10) NULL, " & _
                            "ShopName varchar(50) NULL, " & _
                            "TransactionID int NOT NULL DEFAULT '0', " & _
                            "ComputerID int NOT NULL DEFAULT '0',  " & _
                            "PayDetailID int NOT NULL DEFAULT '0', " & _
                            "SaleDate date NULL, " & _
                            "DocType int NOT NULL DEFAULT '0', " & _
                            "ReceiptID int NOT NULL DEFAULT '0',  " & _
                            "ReceiptMonth tinyint NOT NULL DEFAULT '0', " & _
                            "ReceiptYear smallint NOT NULL DEFAULT '0', " & _
                            "SessionID int NOT NULL DEFAULT '0',  " & _
                            "CloseComputerID int NOT NULL DEFAULT '0', " & _
                            "OpenTime datetime NULL, " & _
                            "CloseTime datetime NULL, " & _
                            "VoidTime datetime NULL,  " & _
                            "openStaffID int NOT NULL DEFAULT '0', " & _
                            "PaidStaffID int NOT NULL DEFAULT '0', " & _
                            "VoidStaffID int NOT NULL DEFAULT '0', " & _
                            "VoidReason text NULL,  " & _
                            "TransactionStatusID smallint NOT NULL DEFAULT '0', " & _
                            "TransactionVATable decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "TransactionVAT decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "ServiceCharge decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT '0',  " & _
                            "TransactionExemptVAT decimal(18,4), " & _
                            "OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "NoCustomer smallint NOT NULL DEFAULT '0',  " & _
                            "PayTypeID int NOT NULL DEFAULT '0', " & _
                            "PaidAmount decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "PayTypeName varchar(500) NULL,  " & _
                            "PayTypeOrdering INT NOT NULL DEFAULT '0', " & _
                            "PaymentVAT decimal(18,4) NOT NULL DEFAULT '0', " & _
                            "IsSale TinyINT NOT NULL DEFAULT '0',  " & _
                            "IsVAT TinyINT NOT NULL DEFAULT '0', " & _
                            "IsOtherReceipt TinyINT NOT NULL DEFAULT '0', " & _
                            "IsPrepaid TinyINT NOT NULL DEFAULT '0',  " & _
                            "PrepaidDiscountPercent  decimal(10,4) NOT NULL DEFAULT '0', " & _
                            "PaidByName varchar(100) NULL  " & _
                            ") ENGINE=InnoDB; "
                dbUtil.sqlExecute(sqlScript, objCnn)
                ' A new table is empty, so the payment step loads all history too.
                StartDate = ""
                EndDate = ""
                condStr = ""
            Else
                ' set type to InnoDB
                If UCase(dt.Rows(0)("Engine")) <> "INNODB" Then dbUtil.sqlExecute("ALTER Table DummyTranPayment Engine = 'INNODB'", objCnn)
            End If


            ' add Transaction Exempt VAT
            If IsFieldNameExist(dbUtil, objCnn, "DummyTranPayment", "TransactionExemptVAT") = False Then
                ' Brings older payment tables up to the column list that the INSERT below writes.
                dbUtil.sqlExecute("ALTER Table DummyTranPayment Add TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT '0'", objCnn)
            End If

            ' create Index for query
            Try
                ' As for DummyTran, errors from indexes that already exist are swallowed so later
                ' runs continue.
                dbUtil.sqlExecute("alter table `DummyTranPayment` add index `SaleDateIndex` (`SaleDate`)", objCnn)
                dbUtil.sqlExecute("alter table `DummyTranPayment` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
                dbUtil.sqlExecute("alter table `DummyTranPayment` add index `TransactionIndex` (`TransactionID`, `ComputerID`)", objCnn)

            Catch ex As Exception
            End Try

            ' clear target data
            If reportKeyForPrepareData <> "" Then
                ' Same key-based clearing as DummyTran, applied to the payment table; dates are
                ' ignored on this path.
                DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_DUMMTRANSANDPAYMENTDATA, "SaleDate", "ShopID", "DummyTranPayment")
            Else
                ' Same delete rule as for DummyTran: the range of the copy below.
                sqlScript = "Delete From DummyTranPayment Where 1=1 " & condStr
                ' Uses the condStr left by the DummyTran step or cleared above. If DummyTran was
                ' just created, condStr is empty and the whole payment table is emptied.
                dbUtil.sqlExecute(sqlScript, objCnn)
            End If

            ' make Condition for Date for non deleted transaction
            If reportKeyForPrepareData <> "" Then
                ' Same shop-and-date restriction as for DummyTran, so both tables are rebuilt for
                ' the same key set.
                joinTableTran = " INNER JOIN ReportSummaryForReCreateSummary rc ON " & _
                                " rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
                whereCond = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND " & _
                                " rc.ReportTypeID = " & REPORTTYPE_DUMMTRANSANDPAYMENTDATA & _
                                " "
            Else
                joinTableTran = " "
                ' condStr reuses the range computed for DummyTran. The payment load is unfiltered
                ' when either table was newly created.
                whereCond = " " & condStr
            End If

            ' Copy the source rows of the key or of the range to the destination table
            vatField = ""
            ' The source column is checked again rather than reusing the earlier vatField, so this
            ' step builds its own select tail.
            If IsFieldNameExist(dbUtil, objCnn, "OrderTransaction", "TransactionExemptVAT") = True Then
                vatField = vatField & ", a.TransactionExemptVAT as TransactionExemptVAT "
            Else
                vatField = vatField & ", 0 as TransactionExemptVAT "
            End If
            sTemp = "Insert Data To DummyTranPayment"
            ' Here productlevel, paydetail and paytype are plain inner joins without ON clauses,
            ' and the WHERE supplies the join conditions. A transaction therefore appears only if
            ' it has a pay line whose PayTypeID matches a paytype TypeID and whose ShopID matches
            ' a productlevel. whereCond is appended after the closing parenthesis of the WHERE and
            ' starts with " AND".
            sqlScript = "INSERT INTO DummyTranPayment(ShopID, ShopOrdering, ShopCode, ShopName,  " & _
                 "TransactionID, ComputerID, PayDetailID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear,  " & _
                 "SessionID, CloseComputerID, OpenTime, Closetime, VoidTime, OpenStaffID, PaidStaffID, " & _
                 "VoidStaffID, VoidReason,  TransactionStatusID, TransactionVATAble, TransactionVAT, " & _
                 "TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, " & _
                 " OtherAmountDiscount, NoCustomer, PayTypeID, PaidAmount, PayTypeName, PayTypeOrdering, PaymentVAT, " & _
                 "IsSale, IsVAT,  IsOtherReceipt, isPrepaid, " & _
                 "PrepaidDiscountPercent, PaidByName, TransactionExemptVAT) " & _
                 "SELECT a.ShopID,pl.ProductLevelOrder, pl.ProductLevelCode, pl.ProductLevelName, " & _
                 "a.TransactionID,a.ComputerID,d.PayDetailID, a.SaleDate, a.DocType, " & _
                 "a.ReceiptID, a.ReceiptMonth, a.ReceiptYear, a.SessionID, a.CloseComputerID, " & _
                 "a.OpenTime, a.CloseTime, a.VoidTime, a.OpenStaffID, " & _
                 "a.PaidStaffID, a.VoidStaffID, a.VoidReason, " & _
                 "a.TransactionStatusID, a.TransactionVATable, " & _
                 "a.TransactionVAT, a.TransactionExcludeVAT, " & _
                 "a.ServiceCharge, a.ServiceChargeVAT, a.OtherAmountDiscount, " & _
                 "a.NoCustomer, d.PayTypeID, d.Amount, e.PayType, e.PayTypeOrdering, " & _
                 "d.PaymentVAT, e.IsSale, e.IsVAT, " & _
                 "e.IsOtherReceipt, e.IsPrepaid, " & _
                 "d.PrepaidDiscountPercent,d.PaidByName " & vatField & _
             "FROM (((ordertransaction a " & joinTableTran & " JOIN productlevel pl) JOIN paydetail d) " & _
             "JOIN paytype e)  " & _
             "WHERE ((a.ShopID = pl.ProductLevelID) " & _
             "AND (a.TransactionID = d.TransactionID) " & _
             "AND (a.ComputerID = d.ComputerID) " & _
             "AND  (d.PayTypeID = e.TypeID))" & whereCond
            ' d.Amount fills PaidAmount and e.PayType fills PayTypeName, matched by position in
            ' the column list.
            dbUtil.sqlExecute(sqlScript, objCnn)

            ' Reached only after both tables have been cleared and reloaded.
            Return True

        Catch ex As Exception
            ' The log entry combines the step label, the last SQL text built, and the full
            ' exception text.
            sTemp = sTemp & " : Script : " & sqlScript & " : " & ex.ToString
            ' Records the failure through the same connection before the exception leaves this
            ' method.
            InsertErrorDetail(dbUtil, objCnn, sTemp)
            ' The exception is rethrown, so callers see the failure as well as the logged detail.
            Throw ex
        End Try

    End Function
End Class
