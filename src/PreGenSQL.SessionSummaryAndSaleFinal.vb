Imports System
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient

Partial Public Class PreGenSQL

    'Gen data to table: Summary_SessionSummary
    Public Shared Function GenSessionSummary(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Dim sqlv As String
        Dim whScan As String = ""
        Dim joinRCTb As String
        Dim wher As String
        Dim Sqlt As String
        Dim sqlvs As String
        Dim isDepositSessionIDExist As Boolean
        Dim db1 As DataTable
        Dim directReportForConvertPayType As Integer = 0
        Dim joinCondition As String

        ' StartDate and EndDate are appended as raw SQL text, so the caller must pass ready-made
        ' SQL date expressions, quoted where needed; an empty string leaves that bound open. Alias
        ' c is Session in the source queries and the summary table in the delete, so one filter
        ' string serves both.
        If StartDate <> "" Then whScan = whScan & " AND c.SessionDate >= " & StartDate
        If EndDate <> "" Then whScan = whScan & " AND c.SessionDate <= " & EndDate

        ' Dropping any view of this name first means the status check below only sees a real
        ' table, and a view is replaced by a newly created InnoDB table.
        dbUtil.sqlExecute("drop view if exists Summary_SessionSummary", objCnn)
        '-------------------------------------------------------------------------------
        'Create Summary_SessionSummary table if not exists (first time use this program)
        sqlv = "SHOW TABLE STATUS WHERE NAME='Summary_SessionSummary'"
        db1 = dbUtil.List(sqlv, objCnn)
        ' No status row means the table is missing, so it is created with the full column set; an
        ' existing table on another engine is converted instead.
        If db1.Rows.Count = 0 Then
            sqlv = "create table if not exists Summary_SessionSummary (ShopID int,ShopCode varchar(50),ShopName varchar(100), " & _
                "SessionID int,ComputerID int, SessionDate datetime, OpenSessionAmount decimal(18,4), " & _
                "CloseSessionAmount decimal(18,4),ComputerName varchar(100),RegistrationNumber varchar(100), " & _
                "OpenSessionDateTime datetime,CloseSessionDateTime datetime,PayType varchar(100),IsSale tinyint,PayTypeID int, ConvertPayTypeTo int," & _
                "OpenStaffID int, OpenStaff varchar(200),CloseStaffID int,CloseStaff varchar(200)," & _
                "PayAmount decimal(18,4), TotalCashInOut decimal(18,4), TotalDeposit decimal(18,4)) ENGINE = InnoDB"
            dbUtil.sqlExecute(sqlv, objCnn)
        ElseIf UCase(db1.Rows(0)("Engine")) <> "INNODB" Then
            dbUtil.sqlExecute("ALTER Table Summary_SessionSummary Engine = 'INNODB'", objCnn)
        End If

        ' A table without ConvertPayTypeTo gets it with default 0, so the insert below, which
        ' names that column, does not fail.
        If IsFieldNameExist(dbUtil, objCnn, "Summary_SessionSummary", "ConvertPayTypeTo") = False Then
            dbUtil.sqlExecute("ALTER Table Summary_SessionSummary Add ConvertPayTypeTo int NOT NULL DEFAULT '0'", objCnn)
        End If

        ' An error from adding the indexes, for example when an index of that name already exists,
        ' is swallowed so repeated runs continue; if the first statement raises, the second is not
        ' attempted.
        Try
            dbUtil.sqlExecute("alter table `Summary_SessionSummary` add index `SaleDateIndex` (`SessionDate`)", objCnn)
            dbUtil.sqlExecute("alter table `Summary_SessionSummary` add index `SaleDateShopIndex` (`SessionDate`, `ShopID`)", objCnn)
        Catch ex As Exception
        End Try
        '---------------------------------------------------------------------------------

        If reportKeyForPrepareData <> "" Then
            ' With a report key, clearing is handed to the shared helper with this report type and
            ' the SessionDate and ShopID column names, and the date range is not used.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SESSIONSUMMARY, "SessionDate", "ShopID", _
                                         New String() {"Summary_SessionSummary"})
        Else
            ' Without a key, rows in the date range are deleted; the 0=0 lets each bound be
            ' appended as an AND clause, and with both dates empty every row goes.
            sqlv = "Delete c From Summary_SessionSummary c Where 0=0 " & whScan
            dbUtil.sqlExecute(sqlv, objCnn)
        End If

        If reportKeyForPrepareData <> "" Then
            ' Limits each source query to sessions whose shop (Session.ProductLevelID) and date
            ' appear in ReportSummaryForReCreateSummary; the key and report type conditions that
            ' pick those rows go into wher.
            joinRCTb = " INNER JOIN ReportSummaryForReCreateSummary rc ON rc.ShopID = c.ProductLevelID AND rc.SaleDate = c.SessionDate "

            wher = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & _
            "' AND  rc.ReportTypeID = " & REPORTTYPE_SESSIONSUMMARY & " "

        Else
            joinRCTb = " "

            ' Without a key the date range is the only restriction on the source rows.
            wher = " " & whScan
        End If

        ' Reads one program property row; if none exists the default of 0 stays in force.
        db1 = dbUtil.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=16 AND KeyID=1", objCnn)

        If db1.Rows.Count > 0 Then
            directReportForConvertPayType = db1.Rows(0)("PropertyValue")
        End If

        If directReportForConvertPayType = 0 Then
            joinCondition = " b.PayTypeID = d.TypeID "
        Else
            ' When the property is non-zero, a positive SmartcardType replaces PayTypeID for the
            ' match: a payment with PayTypeID 1 and SmartcardType 5 is reported under pay type 5,
            ' while SmartcardType 0 keeps it under 1.
            joinCondition = " IF (b.SmartcardType > 0, b.SmartCardType, b.PayTypeID) = d.TypeID "
        End If

        ' Sums PayDetail amounts per session, closing computer and pay type for transactions with
        ' status 2 and a receipt number above 0. The session is matched through CloseComputerID,
        ' while PayDetail is matched through the transaction's own ComputerID.
        sqlv = "select a.sessionid, a.CloseComputerID as ComputerID, d.PayType, d.ConvertPayTypeTo, d.IsSale,d.TypeID As PayTypeID, " & _
               "sum(b.Amount) as PayAmount " & _
               "from OrderTransaction a " & _
               "INNER JOIN PayDetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid " & _
               " inner join Session c ON a.CloseComputerID=c.computerid and a.sessionid=c.sessionid " & joinRCTb & _
               " inner join paytype d ON " & joinCondition & " " & _
               " where a.TransactionStatusID=2 AND a.ReceiptID>0 " & wher & _
               " group by a.sessionid,a.CloseComputerID,d.PayType,d.IsSale,d.TypeID, d.ConvertPayTypeTo "

        '-------------------------------------------------------------------------------------------
        Sqlt = "select a.SessionID,a.ComputerID,SUM(a.CashMovement*a.TotalCashOutPrice) AS TotalCashInOut" & _
            " from CashOutOrderTransaction a INNER JOIN Session c " & joinRCTb & _
            " where a.SessionID=c.SessionID AND a.ComputerID=c.ComputerID AND a.TransactionStatusID=2 " & wher & " group by a.SessionID,a.ComputerID"

        '-------------------------------------------------------------------------------------------
        isDepositSessionIDExist = IsFieldNameExist(dbUtil, objCnn, "DepositTransaction", "SessionID")

        ' When DepositTransaction has a SessionID column, deposit payments are totalled from
        ' PayDetail for DepositStatusID 2; otherwise deposits are reached through their
        ' OrderTransaction's session and DepositPrice is summed for statuses other than 4.
        If isDepositSessionIDExist = True Then
            sqlvs = "select a.SessionID,a.CloseComputerID As ComputerID,SUM(b.Amount) AS TotalDeposit " & _
            "   From DepositTransaction a INNER JOIN Session c INNER JOIN PayDetail b " & joinRCTb & " " & _
            "  Where a.SessionID=c.SessionID AND a.CloseComputerID=c.ComputerID AND a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND " & _
            "    a.DepositStatusID=2 " & wher & " group by a.SessionID,a.CloseComputerID"
        Else
            sqlvs = "select a.SessionID,a.CloseComputerID As ComputerID,SUM(d.DepositPrice) AS TotalDeposit " & _
            "   From OrderTransaction a INNER JOIN Session c INNER JOIN DepositTransaction d " & joinRCTb & " " & _
            "  Where a.TransactionID = d.TransactionID AND a.ComputerID = d.ComputerID AND d.DepositStatus <> 4 AND " & _
            " a.SessionID = c.SessionID AND a.CloseComputerID = c.ComputerID " & _
            wher & "    group by a.SessionID,a.CloseComputerID"
        End If

        ' The right-hand side still reads the payment query in sqlv, so it is nested before sqlv
        ' is overwritten. Each session gets one row per pay type; cash and deposit totals join on
        ' session and computer only, so they repeat on each pay type row: a session with cash and
        ' card payments and a cash total of 100 yields two rows both showing 100. Sessions with
        ' none of the three totals are left out.
        sqlv = "Insert INTO Summary_SessionSummary(ShopID, ShopCode, ShopName, " & _
            "SessionID, ComputerID, SessionDate, OpenSessionAmount, CloseSessionAmount, " & _
            "OpenSessionDateTime, CloseSessionDateTime, OpenStaffID, OpenStaff, " & _
            "CloseStaffID, CloseStaff, ComputerName, RegistrationNumber, PayType, IsSale, PayTypeID, ConvertPayTypeTo, PayAmount, " & _
            "TotalCashInOut, TotalDeposit) select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, " & _
            "s.SessionID, s.ComputerID, s.SessionDate, " & _
            " s.OpenSessionAmount, s.CloseSessionAmount, s.OpenSessionDateTime, s.CloseSessionDateTime, " & _
            " s.OpenStaffID, CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) as OpenStaff, " & _
            " s.CloseStaffID, CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) as CloseStaff, c.ComputerName, c.RegistrationNumber, " & _
            " aa.PayType, aa.IsSale, aa.PayTypeID, aa.ConvertPayTypeTo, aa.PayAmount, bb.TotalCashInOut, cc.TotalDeposit " & _
            "From Session s INNER JOIN ComputerName c ON s.ComputerID = c.ComputerID " & _
            " INNER JOIN ProductLevel pl ON s.ProductLevelID = pl.ProductLevelID " & _
            " LEFT OUTER JOIN Staffs s1 ON s.OpenStaffID = s1.StaffID LEFT OUTER JOIN Staffs s2 ON s.CloseStaffID = s2.StaffID " & _
            " LEFT OUTER JOIN (" & sqlv & ") aa ON s.SessionID = aa.SessionID AND s.ComputerID = aa.ComputerID " & _
            " left outer join (" & Sqlt & ") bb ON s.SessionID=bb.SessionID AND s.ComputerID=bb.ComputerID " & _
            " left outer join (" & sqlvs & ") cc ON s.SessionID=cc.SessionID AND s.ComputerID=cc.ComputerID" & _
            " Where NOT (aa.PayAmount IS NULL AND bb.TotalCashInOut IS NULL AND cc.TotalDeposit IS NULL)" & _
            " Order By Sessiondate,OpenSessionDateTime,PayTypeID "

        dbUtil.sqlExecute(sqlv, objCnn)
        ' Returns True once the insert is issued; the value from sqlExecute is not checked.
        Return True
    End Function

    'Gen Sushi Sale Final Report: Payment POS(Export_Payment_POS), Sale(Export_Sales_Final)
    Public Shared Function GenSushiSaleFinal(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reportKeyForPrepareData As String, ByVal StartDate As String, ByVal EndDate As String) As Boolean
        ' sqlv carries status probes, DDL and both inserts in turn; joinRCTb and wher built for
        ' the sales insert are reused by the payment insert.
        Dim sqlv As String
        Dim whScan As String
        Dim joinRCTb As String
        Dim wher As String
        Dim isFieldExist As Boolean

        Dim db1 As DataTable

        ' Same view-drop and create-or-convert sequence as the session summary, here for
        ' Export_Sales_Final.
        dbUtil.sqlExecute("drop view if exists Export_Sales_Final", objCnn)
        sqlv = "SHOW TABLE STATUS WHERE NAME='Export_Sales_Final'"
        db1 = dbUtil.List(sqlv, objCnn)
        If db1.Rows.Count = 0 Then
            sqlv = "create table if not exists Export_Sales_Final " & _
                "(sales_type_seq int, busidate datetime, storenum varchar(50), total decimal(18,4), " & _
                "price decimal(18,4), nomor varchar(50), NAME varchar(255), PriceBeforeDiscount decimal(18,4), Discount decimal(18,4), PriceAfterDiscount decimal(18,4)) ENGINE = InnoDB"
            dbUtil.sqlExecute(sqlv, objCnn)

            ' A just-created table is empty, so the dates are cleared and the delete and insert
            ' below cover every sale date instead of one range.
            StartDate = ""
            EndDate = ""
        ElseIf UCase(db1.Rows(0)("Engine")) <> "INNODB" Then
            dbUtil.sqlExecute("ALTER Table Export_Sales_Final Engine = 'INNODB'", objCnn)
        End If

        ' A table without PriceAfterDiscount is brought up to the current columns: an existing
        ' TotalPrice is renamed to PriceBeforeDiscount, otherwise PriceBeforeDiscount is added
        ' after NAME; Discount and PriceAfterDiscount are then added in that order. This branch
        ' relies on Discount not existing whenever PriceAfterDiscount is missing.
        isFieldExist = IsFieldNameExist(dbUtil, objCnn, "Export_Sales_Final", "PriceAfterDiscount")

        If isFieldExist = False Then
            isFieldExist = IsFieldNameExist(dbUtil, objCnn, "Export_Sales_Final", "TotalPrice")

            If isFieldExist = True Then
                dbUtil.sqlExecute("ALTER TABLE Export_Sales_Final CHANGE TotalPrice PriceBeforeDiscount decimal(18,4) NOT NULL Default '0'", objCnn)
            Else
                dbUtil.sqlExecute("ALTER TABLE Export_Sales_Final ADD PriceBeforeDiscount decimal(18,4) NOT NULL Default '0' After NAME", objCnn)
            End If
            dbUtil.sqlExecute("ALTER TABLE Export_Sales_Final ADD Discount decimal(18,4) NOT NULL Default '0' After PriceBeforeDiscount", objCnn)
            dbUtil.sqlExecute("ALTER TABLE Export_Sales_Final ADD PriceAfterDiscount decimal(18,4) NOT NULL Default '0' After Discount", objCnn)
        End If

        ' Index errors are ignored so the method can be run again.
        Try
            dbUtil.sqlExecute("alter table `Export_Sales_Final` add index `SaleDateIndex` (`busidate`)", objCnn)
        Catch ex As Exception
        End Try

        whScan = ""

        ' The source filter uses OrderTransaction.SaleDate; the delete below applies the same
        ' bounds to busidate.
        If StartDate <> "" Then whScan = whScan & " AND ot.SaleDate >= " & StartDate
        If EndDate <> "" Then whScan = whScan & " AND ot.SaleDate <= " & EndDate

        If reportKeyForPrepareData <> "" Then
            ' With a key, the shared helper clears rows for this report type using busidate and
            ' storenum as the date and shop columns.
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SUSHISALEFINAL, "busidate", "storenum", New String() {"Export_Sales_Final"})
        Else
            sqlv = "Delete From Export_Sales_Final Where 0=0 "
            If StartDate <> "" Then sqlv = sqlv & " AND busidate >= " & StartDate
            If EndDate <> "" Then sqlv = sqlv & " AND busidate <= " & EndDate
            dbUtil.sqlExecute(sqlv, objCnn)
        End If

        If reportKeyForPrepareData <> "" Then
            ' Comma join: the rc row is tied to the order's shop and date by the conditions in
            ' wher rather than by an ON clause.
            joinRCTb = ", ReportSummaryForReCreateSummary rc "

            wher = " AND rc.ReCreateKey = '" & ReplaceSuitableStringForSQL(reportKeyForPrepareData) & _
            "' AND  rc.ReportTypeID = " & REPORTTYPE_SUSHISALEFINAL & " AND rc.ShopID = ot.ShopID AND rc.SaleDate = ot.SaleDate "

        Else
            joinRCTb = " "

            wher = " " & whScan
        End If
        ' One row per sale mode, date, shop code and product, for transactions with status 2 or
        ' 11, a non-zero receipt and order status 1, 2 or 5. price is the average unit price: 3
        ' units whose TotalPrice sums to 30 give 10. Discount is TotalPrice minus SalePrice
        ' summed, so 30 before and 27 after gives 3.
        sqlv = "Insert INTO Export_Sales_Final(sales_type_seq, busidate, storenum, total, price, " & _
                "nomor, NAME, PriceBeforeDiscount, Discount, PriceAfterDiscount) " & _
            "Select od.SaleMode, ot.SaleDate, pl.ProductLevelCode, Sum(od.Amount) as Amount, Sum(odd.TotalPrice)/ Sum(od.Amount) as price, " & _
            " p.ProductCode, p.ProductName, Sum(odd.TotalPrice) as PriceBeforeDiscount, Sum(odd.TotalPrice - odd.SalePrice) as Discount, " & _
            " Sum(odd.SalePrice) as PriceAfterDiscount " & _
            "From OrderTransaction ot, OrderDetail od, OrderDiscountDetail odd, ProductLevel pl, Products p " & joinRCTb & _
            "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
            " od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND od.OrderDetailID = odd.OrderDetailID AND " & _
            " ot.ShopID = pl.ProductLevelID AND od.ProductID = p.ProductID AND ot.ReceiptID <> 0 AND " & _
            " ot.TransactionStatusID IN (2,11) AND od.OrderStatusID IN (1,2,5) " & wher & " Group by od.SaleMode, ot.SaleDate, pl.ProductLevelCode, " & _
            "p.ProductCode, p.ProductName "

        dbUtil.sqlExecute(sqlv, objCnn)

        ' The payment export goes through the same preparation on Export_Payment_POS.
        dbUtil.sqlExecute("drop view if exists Export_Payment_POS", objCnn)
        sqlv = "SHOW TABLE STATUS WHERE NAME='Export_Payment_POS'"
        db1 = dbUtil.List(sqlv, objCnn)
        If db1.Rows.Count = 0 Then
            sqlv = "create table if not exists Export_Payment_POS (busidate datetime, storenum varchar(50), total decimal(18,4), " & _
                        "Name varchar(100)) ENGINE = InnoDB"
            dbUtil.sqlExecute(sqlv, objCnn)

            ' Clearing here widens only the payment step; the sales step has already run with its
            ' own range.
            StartDate = ""
            EndDate = ""
        ElseIf UCase(db1.Rows(0)("Engine")) <> "INNODB" Then
            dbUtil.sqlExecute("ALTER Table Export_Payment_POS Engine = 'INNODB'", objCnn)
        End If

        Try
            dbUtil.sqlExecute("alter table `Export_Payment_POS` add index `SaleDateIndex` (`busidate`)", objCnn)
        Catch ex As Exception
        End Try

        whScan = ""

        If StartDate <> "" Then whScan = whScan & " AND ot.SaleDate >= " & StartDate
        If EndDate <> "" Then whScan = whScan & " AND ot.SaleDate <= " & EndDate
        ' Only the no-key case rebuilds wher; with a key the rc join and conditions from the sales
        ' step still apply, since both tables use the same report type.
        If reportKeyForPrepareData = "" Then wher = " " & whScan

        If reportKeyForPrepareData <> "" Then
            DeleteDataInPreGenSummaryTableFromReportKey(dbUtil, objCnn, reportKeyForPrepareData, REPORTTYPE_SUSHISALEFINAL, "busidate", "storenum", New String() {"Export_Payment_POS"})
        Else
            ' Without a key, payment rows in the range are deleted, or all of them when no dates
            ' are given.
            sqlv = "Delete From Export_Payment_POS Where 0=0 "
            If StartDate <> "" Then sqlv = sqlv & " AND busidate >= " & StartDate
            If EndDate <> "" Then sqlv = sqlv & " AND busidate <= " & EndDate
            dbUtil.sqlExecute(sqlv, objCnn)
        End If

        ' Totals PayDetail amounts per date, shop code and pay type display name. A payment maps
        ' to its PayTypeID when SmartCardType is 0 and to its SmartcardType otherwise, so
        ' PayTypeID 1 with SmartCardType 7 is counted under type 7; pay types sharing a
        ' DisplayName are merged into one row.
        sqlv = "Insert INTO Export_Payment_POS(busidate, storenum, total, NAME) " & _
               "Select ot.SaleDate, pl.ProductLevelCode, Sum(pd.Amount) as TotalPrice, pt.DisplayName as NAME " & _
               "From OrderTransaction ot, ProductLevel pl, PayDetail pd, PayType pt " & joinRCTb & _
               "Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND " & _
               " ot.ShopID = pl.ProductLevelID AND ot.ReceiptID <> 0 AND " & _
               " ((pd.PayTypeID = pt.TypeID AND pd.SmartCardType = 0) OR (pd.SmartcardType <> 0 AND pd.SmartcardType = pt.TypeID)) AND " & _
               " ot.TransactionStatusID IN (2,11) " & wher & " Group by ot.SaleDate, pl.ProductLevelCode, pt.DisplayName "

        dbUtil.sqlExecute(sqlv, objCnn)

        ' Returns True after both inserts without checking their results.
        Return True
    End Function


End Class
