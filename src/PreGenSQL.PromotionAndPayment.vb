Option Explicit On
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL

Partial Public Class PreGenSQL

    ''' <summary>
    ''' Builds or refreshes one promotion-discount summary table in three steps: prepare the table,
    ''' remove the rows for the target range or key, then refill it with one INSERT ... SELECT.
    ''' isBySaleMode picks Summary_PromotionReport or Summary_PromotionReportBySaleMode, and the
    ''' report type ID used for the keyed delete and join. Returns True whenever no exception
    ''' escapes.
    ''' </summary>
    Private Shared Function GenSummaryPromotionDataProcess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String, ByVal isBySaleMode As Boolean) As Boolean
        Dim WhereCase As String = ""
        Dim sql, sqlInsert As String
        Dim tb As DataTable
        Dim reportTypeID As Integer
        Dim reportTableName As String
        If isBySaleMode = False Then
            reportTableName = "Summary_PromotionReport"
            reportTypeID = REPORTTYPE_PROMOTIONDATA
        Else
            ' by sale mode
            reportTableName = "Summary_PromotionReportBySaleMode"
            reportTypeID = REPORTTYPE_SUMMARYDATABYSALEMODE
        End If
        WhereCase = ""
        ' StartDate and EndDate are pasted in as they are, unquoted, so each must already be a SQL
        ' date literal. An empty string drops that bound, and two empty strings leave WhereCase
        ' empty.
        If StartDate <> "" Then
            WhereCase = WhereCase & " AND a.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            WhereCase = WhereCase & " AND a.SaleDate <= " & EndDate
        End If
        ' If a view exists under the table's name it is dropped first, so that the name can be
        ' used for a real table.
        dbUtil.sqlExecute("drop view if exists " & reportTableName, objCnn)
        ' SHOW TABLE STATUS returns no row when the table is missing. Otherwise it returns one
        ' row, and the Else branch checks that row's Engine column.
        sql = "SHOW TABLE STATUS WHERE NAME='" & reportTableName & "'"
        tb = dbUtil.List(sql, objCnn)
        ' The create statement already holds TransactionStatusID, so the column upgrade in the
        ' Else branch is needed only for tables that existed before this call.
        If tb.Rows.Count = 0 Then
            If isBySaleMode = False Then
                sql = "create table if not exists Summary_PromotionReport(ShopID int, SaleDate datetime, TransactionStatusID int NOT NULL,  PromotionID int, PromotionName varchar(100), TotalDiscount decimal(18,4), PriceAfterDiscount decimal(18,4),  TotalBill int) ENGINE = InnoDB"
            Else
                ' by sale mode
                sql = "create table if not exists Summary_PromotionReportBySaleMode(SaleMode tinyint, ShopID int, SaleDate datetime, TransactionStatusID int NOT NULL,  PromotionID int, PromotionName varchar(100), TotalDiscount decimal(18,4), PriceAfterDiscount decimal(18,4),  TotalBill int) ENGINE = InnoDB"
            End If
            dbUtil.sqlExecute(sql, objCnn)
        Else
            ' Add field TransactionStatus
            If UCase(tb.Rows(0)("Engine")) <> "INNODB" Then
                ' Convert to INNODB
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " Engine = 'INNODB'", objCnn)
            End If
            ' SHOW FIELDS filtered on the name returns no row when TransactionStatusID is absent
            ' from the old table.
            sql = "SHOW FIELDS From " & reportTableName & " Where Field = 'TransactionStatusID'"
            tb = dbUtil.List(sql, objCnn)
            If tb.Rows.Count = 0 Then
                ' Rows already in an old table get the default 0 and are then set to 2. From then
                ' on they count as completed sales for anything reading the column.
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " ADD TransactionStatusID int NOT NULL DEFAULT '0'", objCnn)
                dbUtil.sqlExecute("Update " & reportTableName & " Set TransactionStatusID = 2 Where TransactionStatusID = 0", objCnn)
            End If
        End If
        Try
            ' If an index statement raises an error, for example because the index already exists,
            ' the empty Catch discards it. When the first statement throws, the second is not
            ' tried.
            dbUtil.sqlExecute("alter table `" & reportTableName & "` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `" & reportTableName & "` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try

        ' With a key, the shared helper removes the rows for the shop and date pairs linked to
        ' that key. Without a key, the date range decides, and with no dates at all every row of
        ' the table is deleted. "Where 0=0" lets WhereCase begin with " AND".
        If reportKeyForPrepareData <> "" Then
            ' Delete old data as the key
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, reportTypeID, "SaleDate", "ShopID", New String() {reportTableName})
        Else
            sql = "Delete a From " & reportTableName & " a Where 0=0 " & WhereCase
            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim tableJoin As String
        ' In keyed mode WhereCase is replaced, not extended, so the date bounds are ignored. Only
        ' the shop and date pairs listed in ReportSummaryForReCreateSummary under this key and
        ' report type are summed. The key goes through ReplaceSuitableStringForSQL before it is
        ' placed inside quotes.
        If reportKeyForPrepareData <> "" Then
            tableJoin = " INNER JOIN ReportSummaryForReCreateSummary rc ON  rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            WhereCase = " AND rc.ReCreateKey = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND  rc.ReportTypeID = " & reportTypeID & " "
        Else
            tableJoin = " "
            WhereCase = " " & WhereCase
        End If
        Dim modeFieldForInsert, modeFieldForGroup, modeForOrderTable As String
        ' Sale mode is added at the end of the select list, the GROUP BY and the insert column
        ' list. The three strings must stay in step, or the insert columns no longer line up with
        ' the selected values.
        If isBySaleMode = True Then
            modeFieldForInsert = ", SaleMode "
            modeForOrderTable = ", a.SaleMode "
            modeFieldForGroup = ", a.SaleMode "
        Else
            modeFieldForInsert = " "
            modeForOrderTable = " "
            modeFieldForGroup = " "
        End If

        ' Produces one row per shop, sale date, price group, promotion name, transaction status
        ' and, in sale mode, sale mode. Only transactions with status 2 or 11 and ReceiptID above
        ' 0 are read. The left join keeps discounts whose PriceGroupID has no promotionpricegroup
        ' row and names them 'Other Discount'. TotalBill counts distinct TransactionID and
        ' ComputerID pairs, so a bill with three discount lines in one group counts once, while
        ' the sums add every line.
        sql = "select a.ShopID,a.SaleDate,a.TransactionStatusID,c.PriceGroupID As PromotionID, " & _
        " IF(d.PromotionPriceName is NULL,'Other Discount',d.PromotionPriceName) As PromotionName, " & _
        "SUM(c.DiscountPrice) As TotalDiscount,SUM(c.PriceAfterDiscount) As PriceAfterDiscount," & _
        "COUNT(DISTINCT a.TransactionID,a.ComputerID) As TotalBill " & modeForOrderTable & _
        "From ordertransaction a " & tableJoin & _
        " inner join orderdetail b on a.transactionid=b.transactionid and a.computerid=b.computerid  " & _
        " inner join orderpromotiondiscountdetail c on b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid  " & _
        " left outer join promotionpricegroup d ON c.PriceGroupID=d.PriceGroupID" & _
        " where a.TransactionStatusID IN (2,11) AND a.ReceiptID>0 " & WhereCase & _
        " Group By a.ShopID,a.SaleDate,c.PriceGroupID,d.PromotionPriceName, a.TransactionStatusID" & modeFieldForGroup

        ' The column list follows the select order exactly: ShopID, SaleDate, TransactionStatusID,
        ' PromotionID, PromotionName, TotalDiscount, PriceAfterDiscount, TotalBill, then SaleMode
        ' when present.
        sqlInsert = "insert into " & reportTableName & "(ShopID, SaleDate, TransactionStatusID, PromotionID, " & _
        "PromotionName, TotalDiscount,  PriceAfterDiscount, TotalBill" & modeFieldForInsert & ") "
        ' Insert text and select text are joined into a single statement, so the whole refill runs
        ' in one call.
        dbUtil.sqlExecute(sqlInsert & sql, objCnn)

        Return True
    End Function

    ''' <summary>
    ''' Public entry for the plain payment summary. It always passes isBySaleMode False, so
    ''' Summary_PaymentReport is filled under REPORTTYPE_PAYMENTDATA.
    ''' </summary>
    Public Shared Function GenSummaryPaymentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Return GenSummaryPaymentDataProcess(dbUtil, objCnn, reportKeyForPrepareData, StartDate, EndDate, False)
    End Function

    ''' <summary>
    ''' Builds or refreshes a payment summary table in the same steps as the promotion process:
    ''' prepare the table and its columns, delete the target rows, then insert grouped payment
    ''' totals. isBySaleMode picks the table name and the report type ID.
    ''' </summary>
    Private Shared Function GenSummaryPaymentDataProcess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String, ByVal isBySaleMode As Boolean) As Boolean
        Dim WhereCase As String = ""
        Dim sql, sqlInsert As String
        Dim tb As DataTable
        Dim isFieldExist As Boolean
        Dim reportTypeID As Integer
        Dim reportTableName As String
        If isBySaleMode = False Then
            reportTableName = "Summary_PaymentReport"
            reportTypeID = REPORTTYPE_PAYMENTDATA
        Else
            ' by sale mode
            reportTableName = "Summary_PaymentReportBySaleMode"
            reportTypeID = REPORTTYPE_SUMMARYDATABYSALEMODE
        End If

        dbUtil.sqlExecute("drop view if exists " & reportTableName, objCnn)
        sql = "SHOW TABLE STATUS WHERE NAME='" & reportTableName & "'"
        tb = dbUtil.List(sql, objCnn)
        If tb.Rows.Count = 0 Then
            If isBySaleMode = False Then
                sql = "create table if not exists Summary_PaymentReport (ShopID int, SaleDate datetime, PayTypeID int, PayTypeName varchar(100), OriginalPayTypeID int, OriginalPayTypeName varchar(100), TotalPay decimal(18,4), TotalPayDiscount decimal(18,4), TotalVAT decimal(18,4), TotalBill int NOT NULL, IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint, IsFromEDC int NOT NULL DEFAULT '0', DocType smallint) ENGINE = InnoDB"
            Else
                ' by sale mode
                sql = "create table if not exists Summary_PaymentReportBySaleMode (SaleMode tinyint, ShopID int, SaleDate datetime, PayTypeID int, PayTypeName varchar(100), OriginalPayTypeID int, OriginalPayTypeName varchar(100), TotalPay decimal(18,4), TotalPayDiscount decimal(18,4), TotalVAT decimal(18,4), TotalBill int NOT NULL, IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint, IsFromEDC int NOT NULL DEFAULT '0', DocType smallint) ENGINE = InnoDB"
            End If
            dbUtil.sqlExecute(sql, objCnn)
        Else
            If UCase(tb.Rows(0)("Engine")) <> "INNODB" Then
                ' Convert to INNODB
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " Engine = 'INNODB'", objCnn)
            End If
        End If
        ' tb still holds the SHOW TABLE STATUS result, so columns are checked only on tables that
        ' existed before this call. A table just created already has all of them.
        If tb.Rows.Count <> 0 Then
            isFieldExist = IsFieldNameExist(dbUtil, objCnn, reportTableName, "TotalBill")
            If isFieldExist = False Then
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " ADD TotalBill int NOT NULL DEFAULT '0'", objCnn)
            End If
            isFieldExist = IsFieldNameExist(dbUtil, objCnn, reportTableName, "OriginalPayTypeID")
            If isFieldExist = False Then
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " ADD OriginalPayTypeID int NOT NULL DEFAULT '0'", objCnn)
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " ADD OriginalPayTypeName varchar(100) NULL ", objCnn)
                ' Adding a column leaves older summary rows without its values, so StartDate is
                ' moved back five years to widen the rebuild. The IsFromEDC check below moves it
                ' back ten years and wins when both columns are added in one call. The wider start
                ' matters only without a key, since keyed mode replaces WhereCase.
                StartDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(Now.AddYears(-5))
            End If
            isFieldExist = IsFieldNameExist(dbUtil, objCnn, reportTableName, "IsFromEDC")
            If isFieldExist = False Then
                dbUtil.sqlExecute("ALTER Table " & reportTableName & " ADD IsFromEDC int NOT NULL DEFAULT '0'", objCnn)
                StartDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(Now.AddYears(-10))
            End If
        End If
        Try
            dbUtil.sqlExecute("alter table `" & reportTableName & "` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `" & reportTableName & "` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try

        ' The date filter is built here, after the column checks, so that a StartDate moved back
        ' above is the one applied to both the delete and the insert.
        WhereCase = ""
        If StartDate <> "" Then
            WhereCase = WhereCase & " AND a.SaleDate >= " & StartDate
        End If
        If EndDate <> "" Then
            WhereCase = WhereCase & " AND a.SaleDate <= " & EndDate
        End If
        If reportKeyForPrepareData <> "" Then
            ' Delete old data as the key
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, reportTypeID, "SaleDate", "ShopID", New String() {reportTableName})
        Else
            sql = "Delete a From " & reportTableName & " a Where 0=0 " & WhereCase
            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim tableJoin As String = ""
        If reportKeyForPrepareData <> "" Then
            ' The key table is joined through the comma list. Its join conditions on shop and date
            ' travel in WhereCase together with the key and the report type.
            tableJoin = ", ReportSummaryForReCreateSummary rc "
            WhereCase = " AND rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate AND rc.ReCreateKey = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND  rc.ReportTypeID = " & reportTypeID
        Else
            tableJoin = " "
            WhereCase = " " & WhereCase
        End If
        Dim modeFieldForInsert, modeFieldForGroup, modeForOrderTable As String
        If isBySaleMode = True Then
            modeFieldForInsert = ", SaleMode "
            modeForOrderTable = ", a.SaleMode "
            modeFieldForGroup = ", a.SaleMode "
        Else
            modeFieldForInsert = ""
            modeForOrderTable = ""
            modeFieldForGroup = ""
        End If
        Dim bolTransactionStatus As Boolean = False
        If bolTransactionStatus = True Then
            Dim payTypeOption As Integer = 0
            tb = dbUtil.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)
            If tb.Rows.Count > 0 Then
                payTypeOption = CInt(tb.Rows(0)("PropertyValue"))
            End If
            If payTypeOption = 0 Then
                sql = "select a.ShopID,a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName," & _
                "SUM(b.Amount) AS TotalPay, " & _
                "SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                "sum(paymentVAT) AS TotalVAT, Count(*) as TotalBill, " & _
                "IsSale, IsVAT,  IsOtherReceipt, a.DocType, b.IsFromEDC " & modeForOrderTable & _
                "From ordertransaction a, paydetail b, paytype c " & tableJoin & _
                "Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID IN (2,11) AND  a.ReceiptID>0 " & WhereCase & _
                " Group By b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate,a.DocType,b.IsFromEDC" & modeFieldForGroup
                sql = "select a.ShopID,a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName," & _
                "SUM(b.Amount) AS TotalPay, " & _
                "SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                "sum(paymentVAT) AS TotalVAT, Count(*) as TotalBill, " & _
                "IsSale, IsVAT,  IF (TransactionStatusID = 11, 1, c.IsOtherReceipt), a.DocType, b.IsFromEDC " & modeForOrderTable & _
                "From ordertransaction a, paydetail b, paytype c " & tableJoin & _
                "Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID IN (2,11) AND  a.ReceiptID>0 " & WhereCase & _
                " Group By b.PayTypeID,c.PayType,IsSale, IsVAT, a.ShopID,a.SaleDate,a.DocType,b.IsFromEDC" & modeFieldForGroup
            Else
                sql = "select a.ShopID,a.SaleDate,c.TypeID,c.PayType AS PayTypeName," & _
                "SUM(b.Amount) AS TotalPay, " & _
                "SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                "sum(paymentVAT) AS TotalVAT, Count(*) as TotalBill, " & _
                "IsSale, IsVAT,  IsOtherReceipt, a.DocType, b.IsFromEDC " & modeForOrderTable & _
                "From ordertransaction a, paydetail b, paytype c " & tableJoin & _
                "Where a.transactionid=b.transactionid and a.computerid=b.computerid and IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID)=c.TypeID and a.TransactionStatusID IN (2,11) AND  a.ReceiptID>0 " & WhereCase & _
                " Group By c.TypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate,a.DocType,b.IsFromEDC" & modeFieldForGroup
                sql = "select a.ShopID,a.SaleDate,c.TypeID,c.PayType AS PayTypeName," & _
                "SUM(b.Amount) AS TotalPay, " & _
                "SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, " & _
                "sum(paymentVAT) AS TotalVAT, Count(*) as TotalBill, " & _
                "IsSale, IsVAT,  IF (a.TransactionStatusID = 11, 1, c.IsOtherReceipt), a.DocType, b.IsFromEDC " & modeForOrderTable & _
                "From ordertransaction a, paydetail b, paytype c " & tableJoin & _
                "Where a.transactionid=b.transactionid and a.computerid=b.computerid and IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID)=c.TypeID and  a.TransactionStatusID IN (2,11) AND  a.ReceiptID>0 " & WhereCase & _
                " Group By c.TypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate,a.DocType,b.IsFromEDC" & modeFieldForGroup
            End If
            sqlInsert = "Insert into " & reportTableName & "(ShopID, SaleDate, PayTypeID, PayTypeName, TotalPay, TotalPayDiscount, TotalVAT, TotalBill, " & _
            "IsSale, IsVAT, IsOtherReceipt, DocType, IsFromEDC" & modeFieldForInsert & ") "
            dbUtil.sqlExecute(sqlInsert & sql, objCnn)
        Else
            ' c is the pay type recorded on the payment; d is SmartcardType when above 0, else
            ' PayTypeID. A payment with PayTypeID 2 and SmartcardType 5 gets PayTypeID 2 and
            ' OriginalPayTypeID 5. Statuses 5, 8, 12 and 13 are joined but add 0 to every sum, so
            ' groups holding only them appear with zero totals. TotalBill counts status 2 and 11
            ' payment rows, not distinct bills. IsOtherReceipt is forced to 1 for status 11 and
            ' also groups.
            sql = "Select a.ShopID,a.SaleDate,c.TypeID as PayTypeID,c.PayType AS PayTypeName, " & _
            " d.TypeID as OriginalPayTypeID, d.PayType as OriginalPayTypeName, " & _
            " SUM(IF (a.TransactionStatusID IN (2,11), b.Amount, 0)) AS TotalPay, " & _
            " SUM(IF (a.TransactionStatusID IN (2,11), Round(b.Amount*b.PrepaidDiscountPercent/100,2), 0)) AS TotalPayDiscount, " & _
            " SUM(IF (a.TransactionStatusID IN (2,11), paymentVAT, 0)) AS TotalVAT, " & _
            " SUM(IF (a.TransactionStatusID IN (2,11), 1, 0)) as TotalBill, c.IsSale, c.IsVAT, " & _
            " IF (a.TransactionStatusID = 11, 1, c.IsOtherReceipt) as IsOtherReceipt, a.DocType, b.IsFromEDC " & modeForOrderTable & _
            "From OrderTransaction a, PayDetail b, PayType c, PayType d " & tableJoin & _
            "Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID = c.TypeID AND " & _
            " IF(SmartcardType > 0,b.SmartcardType,b.PayTypeID) = d.TypeID AND a.ReceiptID > 0 AND " & _
            " a.TransactionStatusID IN (2,11,5,8,12,13) " & WhereCase & _
            " Group By c.TypeID,c.PayType, d.TypeID, d.PayType, c.IsSale, c.IsVAT, IsOtherReceipt,a.ShopID,a.SaleDate,a.DocType,b.IsFromEDC " & modeFieldForGroup
            ' The insert list follows the select order. OriginalPayTypeID and OriginalPayTypeName
            ' come after the pay type pair, and SaleMode is last when present.
            sqlInsert = "Insert into " & reportTableName & "(ShopID, SaleDate, PayTypeID, PayTypeName, OriginalPayTypeID, OriginalPayTypeName, TotalPay, TotalPayDiscount, TotalVAT, TotalBill, " & _
            "IsSale, IsVAT, IsOtherReceipt, DocType, IsFromEDC" & modeFieldForInsert & ") "
            dbUtil.sqlExecute(sqlInsert & sql, objCnn)
        End If
        Return True
    End Function
    ' 2014-04-30
    Public Shared Function GenSummaryPaymentDataJaldetro(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        ' Fills Summary_PaymentJaldetroReport with four separate inserts. Pay types 1 and 2
        ' without a smartcard go under their own type, and PayTypeID 2 with a smartcard goes under
        ' the smartcard's type. Every PayTypeID above 2 is merged into 99999 'Other Payment', and
        ' cash-out rows with CashMovement -1 become 999999 'PO'. Only status 2 transactions with a
        ' receipt are read.
        Dim sql, sqlInsert As String
        Dim WhereCaseForOrder As String = ""
        Dim WhereCaseForCashOut As String = ""
        Dim tb As DataTable
        ' Two filters are kept because cash-out rows are dated by CashOutDate while order rows use
        ' SaleDate. Both take the same literal dates.
        If StartDate <> "" Then
            WhereCaseForOrder = WhereCaseForOrder & " AND a.SaleDate >= " & StartDate
            WhereCaseForCashOut = WhereCaseForCashOut & " AND a.CashOutDate >= " & StartDate
        End If
        If EndDate <> "" Then
            WhereCaseForOrder = WhereCaseForOrder & " AND a.SaleDate <= " & EndDate
            WhereCaseForCashOut = WhereCaseForCashOut & " AND a.CashOutDate <= " & EndDate
        End If
        dbUtil.sqlExecute("drop view if exists Summary_PaymentJaldetroReport", objCnn)
        sql = "SHOW TABLE STATUS WHERE NAME='Summary_PaymentJaldetroReport'"
        tb = dbUtil.List(sql, objCnn)
        If tb.Rows.Count = 0 Then
            sql = "create table if not exists Summary_PaymentJaldetroReport (ShopID int, SaleDate datetime, PayTypeID int, PayTypeName varchar(100), TotalPay decimal(18,4)) ENGINE = InnoDB"
            dbUtil.sqlExecute(sql, objCnn)
        Else
            If UCase(tb.Rows(0)("Engine")) <> "INNODB" Then
                ' Convert to INNODB
                dbUtil.sqlExecute("ALTER Table Summary_PaymentJaldetroReport Engine = 'INNODB'", objCnn)
            End If

        End If
        Try
            dbUtil.sqlExecute("alter table `Summary_PaymentJaldetroReport` add index `SaleDateIndex` (`SaleDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_PaymentJaldetroReport` add index `SaleDateShopIndex` (`SaleDate`, `ShopID`)", objCnn)
        Catch ex As Exception

        End Try

        If reportKeyForPrepareData <> "" Then
            ' Delete old data as the key
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_PAYMENTJALDETRO, "SaleDate", "ShopID", New String() {"Summary_PaymentJaldetroReport"})
        Else
            ' Cash-out rows are stored with CashOutDate in SaleDate, so this single delete on
            ' SaleDate also clears the PO rows of the range.
            sql = "Delete a From Summary_PaymentJaldetroReport a Where 0=0 " & WhereCaseForOrder
            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim tableJoin As String
        If reportKeyForPrepareData <> "" Then
            tableJoin = ", ReportSummaryForReCreateSummary rc "
            ' In keyed mode the cash-out filter matches the key table's SaleDate against
            ' CashOutDate. This way PO rows are rebuilt for the same shop and day pairs as the
            ' sales.
            WhereCaseForOrder = " AND rc.ReCreateKey = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND  rc.ReportTypeID = " & REPORTTYPE_PAYMENTJALDETRO & " AND rc.ShopID = a.ShopID AND rc.SaleDate = a.SaleDate "
            WhereCaseForCashOut = " AND rc.ReCreateKey = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(reportKeyForPrepareData) & "' AND  rc.ReportTypeID = " & REPORTTYPE_PAYMENTJALDETRO & " AND rc.ShopID = a.ShopID AND rc.SaleDate = a.CashOutDate "
        Else
            tableJoin = " "
            WhereCaseForOrder = " " & WhereCaseForOrder
            WhereCaseForCashOut = " " & WhereCaseForCashOut
        End If
        sqlInsert = "Insert INTO Summary_PaymentJaldetroReport(ShopID, SaleDate, PayTypeID, PayTypeName, TotalPay) "

        sql = "select a.ShopID,a.SaleDate,b.PayTypeID,c.PayType AS PayTypeName," & _
        "SUM(b.Amount) AS TotalPay From ordertransaction a, paydetail b, paytype c " & tableJoin & _
        "Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 and a.ReceiptID>0 AND  (PayTypeID=1 OR (PayTypeID=2 AND SmartcardType=0)) " & WhereCaseForOrder & _
            " Group by b.PayTypeID,c.PayType,a.ShopID,a.SaleDate "
        dbUtil.sqlExecute(sqlInsert & sql, objCnn)

        ' c is joined on SmartcardType, so the pay type name comes from the smartcard's type,
        ' while the selected SmartcardType fills the PayTypeID column.
        sql = " select a.ShopID,a.SaleDate,b.SmartcardType,c.PayType AS PayTypeName," & _
        "SUM(b.Amount) AS TotalPay " & _
        " From ordertransaction a, paydetail b, paytype c " & tableJoin & _
        " Where a.transactionid=b.transactionid and a.computerid=b.computerid and b.SmartcardType=c.TypeID and a.TransactionStatusID=2 and a.ReceiptID>0 AND  (PayTypeID=2 AND SmartcardType<>0) " & WhereCaseForOrder & _
        " Group By b.PayTypeID,c.PayType,a.ShopID,a.SaleDate "
        dbUtil.sqlExecute(sqlInsert & sql, objCnn)

        ' SaleDate be taken from OrderTransaction 
        sql = " Select a.ShopID,a.SaleDate,99999 As PayTypeID,'Other Payment' AS PayTypeName," & _
        "SUM(b.Amount) AS TotalPay " & _
        " From ordertransaction a, paydetail b " & tableJoin & _
        " Where a.transactionid=b.transactionid and a.computerid=b.computerid and a.TransactionStatusID=2 and a.ReceiptID>0 AND  PayTypeID > 2 " & WhereCaseForOrder & _
        " Group By a.ShopID,a.SaleDate "
        ' No pay type join is made here: every PayTypeID above 2 is totalled into one row per shop
        ' and sale date.
        dbUtil.sqlExecute(sqlInsert & sql, objCnn)

        ' Cash-out totals come from TotalCashOutPrice per shop and cash-out day, without any pay
        ' detail join.
        sql = " Select a.ShopID,a.CashOutDate As SaleDate,999999 As PayTypeID,'PO' AS PayTypeName," & _
        "SUM(a.TotalCashOutPrice) AS TotalPay " & _
        " From cashoutordertransaction a " & tableJoin & _
        " Where a.TransactionStatusID=2 and a.ReceiptID>0 and CashMovement=-1 " & WhereCaseForCashOut & _
        " Group By a.ShopID,a.CashOutDate "
        dbUtil.sqlExecute(sqlInsert & sql, objCnn)

        Return True
    End Function
End Class
