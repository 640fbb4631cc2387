Imports PreGenDataSQL.PreGenSQL

' One test a report type over 2026-12-01 .. 2026-12-02 of the sample data; the figures are worked
' out by hand from stubs/sample-data.sql.
Public Class ReportGeneratorTests
    Inherits TestDatabase

    ''' <summary>
    ''' Runs the public entry point once for each report type, in the order given. Every run covers
    ''' 1 and 2 December 2026 and passes an empty third argument. A test that needs one report built
    ''' from another's output must list the source types first.
    ''' </summary>
    Private Sub Generate(ByVal ParamArray reportTypes() As Integer)
        For Each reportType As Integer In reportTypes
            PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", reportType, New Date(2026, 12, 1), New Date(2026, 12, 2))
        Next
    End Sub

    ''' <summary>
    ''' Reads the first column as a Decimal. Scalar returns Nothing when no row matches, and
    ''' CDec(Nothing) is 0, so a missing row reads as 0 instead of failing.
    ''' </summary>
    Private Function Value(ByVal sql As String) As Decimal
        Return CDec(Scalar(sql))
    End Function

    <Fact>
    Public Sub SummaryTranCountsBillsCustomersAndSalesPerShopDayAndStatus()
        Generate(REPORTTYPE_SUMMARYTRAN)
        ' Row throws when the query matches nothing, so this also requires the paid row for shop 2
        ' on 1 December to exist.
        Dim paid As DataRow = Row("SELECT TotalBill, TotalCustomer, SalePrice, ShopCode FROM Summary_TranReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND TransactionStatusID = 2")
        ' Comparing arrays checks all three figures in one assertion: 2 bills, 3 customers and a
        ' sale price of 200.
        Assert.Equal({2D, 3D, 200D}, {CDec(paid("TotalBill")), CDec(paid("TotalCustomer")), CDec(paid("SalePrice"))})
        Assert.Equal("S01", CStr(paid("ShopCode")))
        Assert.Equal(50D, Value("SELECT SalePrice FROM Summary_TranReport WHERE ShopID = 2 AND TransactionStatusID = 4"))

        ' Without ReceiptProductRetailPrice the sale price comes from the receipt's sale price.
        Run("ALTER TABLE OrderTransaction DROP ReceiptProductRetailPrice")
        ' The rerun after the column is dropped must give the same 200 as before. The generator
        ' has to work without that column instead of failing.
        Generate(REPORTTYPE_SUMMARYTRAN)
        Assert.Equal(200D, Value("SELECT SalePrice FROM Summary_TranReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND TransactionStatusID = 2"))
    End Sub

    <Fact>
    Public Sub PaymentDataTakesTheOriginalPayTypeFromTheSmartcardType()
        Generate(REPORTTYPE_PAYMENTDATA)
        Dim card As DataRow = Row("SELECT OriginalPayTypeID, OriginalPayTypeName, TotalPay FROM Summary_PaymentReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND PayTypeID = 2")
        ' The three fields are joined into one string so that one assertion covers them. The
        ' format "0.##" drops trailing zeros, so a stored 30.0000 prints as "30".
        Assert.Equal("20 Visa 30", CStr(card("OriginalPayTypeID") & " " & card("OriginalPayTypeName") & " " & CDec(card("TotalPay")).ToString("0.##")))
        ' The voided receipt's cash is left out.
        Assert.Equal(170D, Value("SELECT TotalPay FROM Summary_PaymentReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND PayTypeID = 1"))
    End Sub

    <Fact>
    Public Sub PromotionDataSumsDiscountPerPromotion()
        ' Adds a discount line for promotion 99. The test expects it under shop 3 with the name
        ' 'Other Discount' and a total discount of 5.
        Run("INSERT INTO OrderPromotionDiscountDetail VALUES (1, 2, 2, 99, 5, 35)")
        Generate(REPORTTYPE_PROMOTIONDATA)
        Assert.Equal(10D, Value("SELECT TotalDiscount FROM Summary_PromotionReport WHERE ShopID = 2 AND PromotionName = 'Happy Hour'"))
        Assert.Equal(5D, Value("SELECT TotalDiscount FROM Summary_PromotionReport WHERE ShopID = 3 AND PromotionID = 99 AND PromotionName = 'Other Discount'"))

        ' A MyISAM table from before TransactionStatusID is converted and gains the column.
        Run("DROP TABLE Summary_PromotionReport; CREATE TABLE Summary_PromotionReport(ShopID int, SaleDate datetime, PromotionID int, PromotionName varchar(100), " &
            "TotalDiscount decimal(18,4), PriceAfterDiscount decimal(18,4), TotalBill int) ENGINE = MyISAM")
        ' The later query on TransactionStatusID only works if the generator added that column to
        ' the rebuilt table. The Happy Hour total of 10 must come through unchanged.
        Generate(REPORTTYPE_PROMOTIONDATA)
        Assert.Equal(10D, Value("SELECT TotalDiscount FROM Summary_PromotionReport WHERE ShopID = 2 AND TransactionStatusID = 2"))
    End Sub

    <Fact>
    Public Sub HourlyDataGroupsByOpenHourAndByPaidHour()
        Generate(REPORTTYPE_HOURLYDATA)
        ' The lunch set receipt was opened at 11:50 and paid at 12:45.
        Assert.Equal(130.7D, Value("SELECT ReceiptPayPrice FROM Summary_HourlyReport WHERE ShopID = 2 AND SaleDate = '2026-12-02' AND Hourly = 11"))
        ' The same receipt is counted at hour 12 in the paid-time table, where its SalePrice is
        ' 120.
        Assert.Equal(120D, Value("SELECT SalePrice FROM Summary_HourlyReport_PaidTime WHERE ShopID = 2 AND SaleDate = '2026-12-02' AND Hourly = 12"))
        ' The open hour 11 must not appear in the paid-time table for that day.
        Assert.Equal(0, Count("Summary_HourlyReport_PaidTime", "Hourly = 11 AND SaleDate = '2026-12-02'"))
    End Sub

    <Fact>
    Public Sub SummaryPromotionCountsTheVouchersOfThePromotion()
        ' The delivery coffees of shop 3 go at the promotion's N price.
        Run("UPDATE OrderDetail SET OrderStatusID = 5, PromotionNPriceID = 10 WHERE TransactionID = 2 AND ComputerID = 2")
        ' The UPDATE sets receipt 2 of computer 2 to status 5 with N-price promotion 10, so shop
        ' 3's promotion figures come from those lines.
        Generate(REPORTTYPE_SUMMARYPROMOTION)
        Dim voucher As DataRow = Row("SELECT Amount, Discount, ProductCode FROM Summary_PromotionDiscountSummary WHERE ShopID = 2 AND PromotionID = 10 AND TotalCoupon = 1")
        Assert.Equal({1D, 10D}, {CDec(voucher("Amount")), CDec(voucher("Discount"))})
        Assert.Equal("T01", CStr(voucher("ProductCode")))
        ' Expects one row for shop 3 and promotion 10: product C01, 3 units, discount 15. ROUND
        ' removes the decimal places so the text is stable, and any extra row would add a
        ' comma-separated entry.
        Assert.Equal("C01:3:15", CStr(Scalar("SELECT GROUP_CONCAT(ProductCode, ':', ROUND(Amount), ':', ROUND(Discount)) FROM Summary_PromotionDiscountSummary WHERE ShopID = 3 AND PromotionID = 10")))
    End Sub

    <Fact>
    Public Sub PaymentJaldetroSplitsCashCardsOtherPaymentsAndCashOut()
        Generate(REPORTTYPE_PAYMENTJALDETRO)
        ' GROUP_CONCAT joins the rows with commas in PayTypeID order, so this one string fixes
        ' every payment row of shop 2 on 1 December: cash 170, card type 20 Visa 30, and 999999 PO
        ' 100.
        Assert.Equal("1 Cash 170,20 Visa 30,999999 PO 100", CStr(Scalar("SELECT GROUP_CONCAT(PayTypeID, ' ', PayTypeName, ' ', ROUND(TotalPay) ORDER BY PayTypeID) " &
                                                                  "FROM Summary_PaymentJaldetroReport WHERE ShopID = 2 AND SaleDate = '2026-12-01'")))
        ' On 2 December the report must also hold a row named 'Other Payment' with 100.
        Assert.Equal(100D, Value("SELECT TotalPay FROM Summary_PaymentJaldetroReport WHERE ShopID = 2 AND SaleDate = '2026-12-02' AND PayTypeName = 'Other Payment'"))
    End Sub

    <Fact>
    Public Sub SessionSummaryListsPaymentsCashInOutAndDepositPerSession()
        Generate(REPORTTYPE_SESSIONSUMMARY)
        Dim cash As DataRow = Row("SELECT PayAmount, TotalCashInOut, TotalDeposit, OpenStaff, ComputerName FROM Summary_SessionSummary WHERE ShopID = 2 AND SessionID = 1 AND PayTypeID = 1")
        ' Session 1's cash row carries the session's cash-in-out total (400) and deposit total
        ' (200) next to the 170 paid in cash. The card row holds 30, as in the payment report.
        Assert.Equal({170D, 400D, 200D}, {CDec(cash("PayAmount")), CDec(cash("TotalCashInOut")), CDec(cash("TotalDeposit"))})
        Assert.Equal("Ann Lee POS1", CStr(cash("OpenStaff") & " " & cash("ComputerName")))
        Assert.Equal(30D, Value("SELECT PayAmount FROM Summary_SessionSummary WHERE ShopID = 2 AND SessionID = 1 AND PayTypeID = 2"))
    End Sub

    <Fact>
    Public Sub SaleFinalExportsSalesAndPaymentsByShopCode()
        Generate(REPORTTYPE_SUSHISALEFINAL)
        ' One cake sold and three taken as stock.
        Dim cake As DataRow = Row("SELECT total, PriceAfterDiscount FROM Export_Sales_Final WHERE storenum = 'S01' AND busidate = '2026-12-01' AND nomor = 'K01'")
        ' Four units in total, at 320 after discount.
        Assert.Equal({4D, 320D}, {CDec(cake("total")), CDec(cake("PriceAfterDiscount"))})
        ' The row with sales_type_seq 2 carries a discount of 10.
        Assert.Equal(10D, Value("SELECT Discount FROM Export_Sales_Final WHERE storenum = 'S01' AND sales_type_seq = 2"))
        ' Payment names come out upper case and ordered by name: CASH 170, then VISA 30.
        Assert.Equal("CASH 170,VISA 30", CStr(Scalar("SELECT GROUP_CONCAT(Name, ' ', ROUND(total) ORDER BY Name) FROM Export_Payment_POS WHERE storenum = 'S01' AND busidate = '2026-12-01'")))

        ' A payment table made afresh beside the existing sales table takes every day.
        Dim payments As String = Dump("Export_Payment_POS")
        ' Dropping only the payment table leaves Export_Sales_Final in place, so the next run
        ' finds one export table missing and the other present.
        Run("DROP TABLE Export_Payment_POS")
        ' Called directly instead of through Generate so that the range is 2 December alone.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUSHISALEFINAL, New Date(2026, 12, 2), New Date(2026, 12, 2))
        ' Dump sorts its lines, so the tables only need the same rows, not the same row order.
        Assert.Equal(payments, Dump("Export_Payment_POS"))
    End Sub

    <Fact>
    Public Sub SaleHourlyProductGroupsProductsByOpenHour()
        Generate(REPORTTYPE_SALEHOURLYDATA)
        ' Product 3 shows up at two open hours on 1 December: 1 unit at hour 10 and 3 units at
        ' hour 16, both with GroupOrdering 2.
        Assert.Equal("10:1:2,16:3:2", CStr(Scalar("SELECT GROUP_CONCAT(Hourly, ':', ROUND(Amount), ':', GroupOrdering ORDER BY Hourly) FROM Summary_SaleHourlyProduct " &
                                                   "WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND ProductID = 3")))
    End Sub

    <Fact>
    Public Sub SaleModeDataSumsReceiptsPerSaleMode()
        Generate(REPORTTYPE_SALEMODEDATA)
        Assert.Equal(135D, Value("SELECT SalePrice FROM Summary_TranSaleModeReport WHERE ShopID = 3 AND SaleModeName = 'Delivery'"))
        Assert.Equal(30D, Value("SELECT SalePrice FROM Summary_TranSaleModeReport WHERE ShopID = 2 AND SaleModeName = 'Take Away'"))
    End Sub

    <Fact>
    Public Sub StockOnlyHoldsOnlyStockReceipts()
        Generate(REPORTTYPE_STOCKDATA)
        ' The whole table is concatenated, so the single expected entry also proves there are no
        ' other rows: product 3, status 11, 3 units, sale price 240.
        Assert.Equal("3:11:3:240", CStr(Scalar("SELECT GROUP_CONCAT(ProductID, ':', TransactionStatusID, ':', ROUND(Amount), ':', ROUND(SalePrice)) FROM Summary_ProductReport_StockOnly")))
    End Sub

    <Fact>
    Public Sub KdsProcessDataAveragesSecondsPerProductAndHour()
        Generate(REPORTTYPE_KDSPROCESSDATA)
        ' (300 s / 2 + 120 s / 1) / 2 rows, and 240 s from the KDS table.
        Assert.Equal("2:1:10:135,3:2:9:240", CStr(Scalar("SELECT GROUP_CONCAT(ShopID, ':', ProductID, ':', Hourly, ':', ROUND(AvgTime) ORDER BY ShopID) FROM Summary_KDSProcessData")))
    End Sub

    <Fact>
    Public Sub DummyTranHoldsOneRowPerOrderLineAndPerPayment()
        Generate(REPORTTYPE_DUMMTRANSANDPAYMENTDATA)
        ' Expects 10 DummyTran rows for the range.
        Assert.Equal(10, Count("DummyTran"))
        Assert.Equal(1, CInt(Scalar("SELECT ParentOrderDetailID FROM DummyTran WHERE TransactionID = 5 AND ComputerID = 1 AND OrderDetailID = 2")))
        ' Expects 7 DummyTranPayment rows.
        Assert.Equal(7, Count("DummyTranPayment"))
        ' Pay detail 1 of receipt 5 is a Voucher of 100.
        Assert.Equal("Voucher 100", CStr(Scalar("SELECT CONCAT(PayTypeName, ' ', ROUND(PaidAmount)) FROM DummyTranPayment WHERE TransactionID = 5 AND PayDetailID = 1")))
    End Sub

    <Fact>
    Public Sub SaleNonSaleCombinesSoldProductsWithStockRows()
        ' Generate runs the types in the listed order, so Summary_ProductReport and the stock-only
        ' table are filled before the combined table is built.
        Generate(REPORTTYPE_SUMMARYDATA, REPORTTYPE_STOCKDATA, REPORTTYPE_PRODUCTREPORT_SALENONSALE)
        Assert.Equal(8, Count("Summary_ProductReport_CombineSaleNonSale"))
        Assert.Equal(1, Count("Summary_ProductReport_CombineSaleNonSale", "TransactionStatusID = 11"))
        ' The combined table's SalePrice total must equal Summary_ProductReport's.
        Assert.Equal(Value("SELECT SUM(SalePrice) FROM Summary_ProductReport"), Value("SELECT SUM(SalePrice) FROM Summary_ProductReport_CombineSaleNonSale"))
    End Sub

    <Fact>
    Public Sub SaleSummaryFromOrderDetailAddsServiceChargeOncePerReceipt()
        Generate(REPORTTYPE_SALESUMMARYFROMORDERDETAIL)
        Dim lunch As DataRow = Row("SELECT SalePrice, TotalPay, TotalReceipt FROM Summary_SaleSummaryFromOrderDetail WHERE ShopID = 2 AND SaleDate = '2026-12-02'")
        Assert.Equal({130.7D, 130.7D, 1D}, {CDec(lunch("SalePrice")), CDec(lunch("TotalPay")), CDec(lunch("TotalReceipt"))})
        Assert.Equal(15D, Value("SELECT TotalDiscount FROM Summary_SaleSummaryFromOrderDetail WHERE ShopID = 3 AND SaleDate = '2026-12-02'"))

        ' Two stations summarising a day each at the same moment keep their work apart.
        Dim summary As String = Dump("Summary_SaleSummaryFromOrderDetail")
        ' Five rounds give the two connections several chances to overlap. After each round the
        ' table must still equal the dump taken after the ordinary run.
        For attempt As Integer = 1 To 5
            ' Each round gets a new two-party barrier. Each task waits at it after opening its
            ' connection until the other task is ready, so both generator calls start together.
            Dim start As New Threading.Barrier(2)
            ' One task per day. Each task passes the same quoted date as start and end, so it
            ' rebuilds only its own day.
            Task.WaitAll({"'2026-12-01'", "'2026-12-02'"}.Select(Function(day) Task.Run(
                Sub()
                    ' Each task opens its own connection, because one MySqlConnection runs one
                    ' command at a time.
                    Using station As MySqlConnection = OpenConnection()
                        start.SignalAndWait()
                        GenSummary_SaleSummaryFromOrderDetail(DbUtil, station, "", day, day)
                    End Using
                End Sub)).ToArray())
            ' If a generator call throws, Task.WaitAll rethrows it as an AggregateException before
            ' this comparison runs.
            Assert.Equal(summary, Dump("Summary_SaleSummaryFromOrderDetail"))
        Next
    End Sub

    <Fact>
    Public Sub SummaryDataBySaleModeSplitsPaymentsAndPromotionsPerSaleMode()
        Generate(REPORTTYPE_SUMMARYDATABYSALEMODE)
        ' Shop 2's card payment on 1 December appears under sale mode 2 with original type 20 and
        ' 30. These are the same figures as in the plain payment report.
        Assert.Equal("2:2:20:30", CStr(Scalar("SELECT GROUP_CONCAT(SaleMode, ':', PayTypeID, ':', OriginalPayTypeID, ':', ROUND(TotalPay)) FROM Summary_PaymentReportBySaleMode WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND PayTypeID = 2")))
        ' The whole table is concatenated, so it must hold exactly one row: sale mode 2 with a
        ' discount of 10.
        Assert.Equal("2:10", CStr(Scalar("SELECT GROUP_CONCAT(SaleMode, ':', ROUND(TotalDiscount)) FROM Summary_PromotionReportBySaleMode")))
    End Sub

    <Fact>
    Public Sub ExportSplitsEachLineWithTheReceiptVat()
        Generate(REPORTTYPE_CALCULATESALEDATAFOREXPORT)
        ' Two coffees: retail 100, sale 90, discount 10, at 7 % VAT.
        Dim coffee As DataRow = Row("SELECT * FROM Export_Sale_OrderDetail WHERE TransactionID = 1 AND ComputerID = 1 AND OrderDetailID = 1")
        ' Each VAT-inclusive amount is split into amount / 1.07, rounded to four places, plus the
        ' VAT as the remainder: 100 → 93.4579 + 6.5421; 90 → 84.1121 + 5.8879; 10 → 9.3458 +
        ' 0.6542.
        Assert.Equal({93.4579D, 6.5421D, 84.1121D, 5.8879D, 9.3458D, 0.6542D},
                     {"TotalRetailPriceBeforeVAT", "TotalRetailPriceVAT", "SalePriceBeforeVAT", "SalePriceVAT", "DiscountPriceBeforeVAT", "DiscountPriceVAT"}.Select(Function(c) CDec(coffee(c))).ToArray())
        ' The receipt figure 168.2243 is 180 / 1.07 rounded to four places.
        Assert.Equal(168.2243D, Value("SELECT TotalRetailPriceBeforeVAT FROM Export_Sale_OrderTransaction WHERE TransactionID = 1 AND ComputerID = 1"))
        ' Summed over all of receipt 5's lines, the service charge before VAT comes to 10.
        Assert.Equal(10D, Value("SELECT SUM(ServiceChargeBeforeVAT) FROM Export_Sale_OrderDetail WHERE TransactionID = 5"))
    End Sub

    <Fact>
    Public Sub ProductInFlexibleSetListsTheSetAndItsChoices()
        Generate(REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT)
        ' The set product 4 is sold at 120. Its chosen product 5 appears once, and the per-shop
        ' row shows shop 2 with one set at 120.
        Assert.Equal("4:120", CStr(Scalar("SELECT GROUP_CONCAT(FlexibleProductID, ':', ROUND(FlexibleSalePrice)) FROM Summary_FlexibleOrderDetail")))
        Assert.Equal("4:5:1", CStr(Scalar("SELECT GROUP_CONCAT(FlexibleProductID, ':', ProductID, ':', ROUND(Amount)) FROM Summary_ProductInFlexible")))
        Assert.Equal("2:4:1:120", CStr(Scalar("SELECT GROUP_CONCAT(ShopID, ':', FlexibleProductID, ':', ROUND(FlexibleAmount), ':', ROUND(FlexibleSalePrice)) FROM Summary_FlexibleProductDetail")))
    End Sub

    ''' <summary>The rows of every report table there is, a dump each.</summary>
    Private Function ReportTables() As String()
        ' Lists every table whose name starts with summary_, export_ or dummytran. The backslash
        ' escapes the underscore, which LIKE would otherwise read as any single character. ORDER
        ' BY lines up the arrays from two calls table by table. Each element is a sorted Dump, so
        ' equal arrays mean no report table changed.
        Return DbUtil.List("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND " &
                           "(TABLE_NAME LIKE 'summary\_%' OR TABLE_NAME LIKE 'export\_%' OR TABLE_NAME LIKE 'dummytran%') ORDER BY TABLE_NAME", Cnn) _
            .Rows.Cast(Of DataRow)().Select(Function(r) Dump(CStr(r(0)))).ToArray()
    End Function

    <Fact>
    Public Sub ASecondRunOfEveryTypeGivesTheSameRows()
        ' Enumerable.Range takes a start and a count. This yields
        ' REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT consecutive values, starting at
        ' REPORTTYPE_SUMMARYDATA.
        Dim everyType As Integer() = Enumerable.Range(REPORTTYPE_SUMMARYDATA, REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT).ToArray()
        Generate(everyType)
        Dim first As String() = ReportTables()
        Generate(everyType)
        ' The second run over the same range must replace the rows, not add to them; doubled rows
        ' would make the dumps differ.
        Assert.Equal(first, ReportTables())
    End Sub

    <Fact>
    Public Sub ASecondRunOverAnOpenRangeGivesTheSameRows()
        ' Calls each generator directly so that the start or end string can be left empty. The
        ' Boolean each generator returns is not checked.
        Dim generators As Func(Of CDBUtil, MySqlConnection, String, String, String, Boolean)() = {
            AddressOf GenSummaryData, AddressOf GenSummaryTranData, AddressOf GenSummaryPaymentData, AddressOf GenSummaryPromotionData,
            AddressOf GenSummaryHourlyData, AddressOf GenSummaryPromotionReport, AddressOf GenSummaryPaymentDataJaldetro, AddressOf GenSessionSummary,
            AddressOf GenSushiSaleFinal, AddressOf GenSummary_SaleHourlyProduct, AddressOf GenSummary_TranSaleModeReport,
            AddressOf GenSummary_ProductReport_StockOnly, AddressOf GenSummary_KDSOrderProcessData, AddressOf GenSummary_DummyTranAndDummyTranPayment,
            AddressOf GenSummary_ProductReport_CombineSaleNonSale, AddressOf GenSummary_SaleSummaryFromOrderDetail,
            AddressOf GenSummary_DataBySaleModeReport, AddressOf GenSummaryProductInFlexibleSetReport}
        ' No dates, a start date only and an end date only.
        For Each range As String() In {New String() {"", ""}, New String() {"'2026-12-02'", ""}, New String() {"", "'2026-12-01'"}}
            ' The database is not reset between ranges, so each range starts from the tables the
            ' previous range left. The variable first is captured again for each range.
            Dim first As String() = Nothing
            For pass As Integer = 1 To 2
                For Each generator In generators
                    ' The arguments follow the delegate's order: utility, connection, empty
                    ' string, start string, end string.
                    generator(DbUtil, Cnn, "", range(0), range(1))
                Next
                ' Only the first pass is stored. After the second pass every report table must
                ' match it.
                If pass = 1 Then first = ReportTables()
            Next
            Assert.Equal(first, ReportTables())
        Next
    End Sub

End Class
