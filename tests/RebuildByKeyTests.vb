Imports PreGenDataSQL.PreGenSQL

' A rebuild of the shop-days queued under a key must leave each table as a date-range run of the
' same days leaves it, however often it runs.
Public Class RebuildByKeyTests
    Inherits TestDatabase

    Private Shared ReadOnly Dec1 As New Date(2026, 12, 1)
    Private Shared ReadOnly Dec2 As New Date(2026, 12, 2)

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this runs before every test in the class,
    ''' ahead of any queueing or registering the test does.
    ''' </summary>
    Public Sub New()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
    End Sub

    ''' <summary>
    ''' Gives back the key under which the shop-days are queued. As the first assertion below
    ''' checks, one row goes in for each report type, shop and day of the range.
    ''' </summary>
    Private Function Queue(ByVal reportTypes() As Integer, ByVal shops() As Integer, ByVal startDate As Date, ByVal endDate As Date) As String
        Return InsertDataToReportSummaryCreateDate(DbUtil, Cnn, reportTypes, shops, startDate, endDate)
    End Function

    ''' <summary>
    ''' Renders the queue under a key as type:shop:date entries sorted on all three, so a comparison
    ''' does not depend on the order the rows were written in.
    ''' </summary>
    Private Function Queued(ByVal key As String) As String
        Return CStr(Scalar("SELECT GROUP_CONCAT(ReportTypeID, ':', ShopID, ':', SaleDate ORDER BY ReportTypeID, ShopID, SaleDate) " &
                           "FROM ReportSummaryForReCreateSummary WHERE ReCreateKey = @p0", key))
    End Function

    <Fact>
    Public Sub QueuesShopDaysUnderANewKey()
        ' Two types times two shops on one day gives four entries, ordered by type and then by
        ' shop.
        Assert.Equal("1:2:2026-12-02,1:3:2026-12-02,9:2:2026-12-02,9:3:2026-12-02", Queued(Queue({1, 9}, {2, 3}, Dec2, Dec2)))

        ' From SessionEndDayDetail, for registered types only; shop "0" or "" is every shop.
        Register(1, 2)
        ' For type 2, shop 2's 2026-12-01 is marked as ended (1) and shop 3's 2026-12-02 is not
        ' (0). The second call below skips only the first of these.
        Run("INSERT INTO ReportSummaryCreateDate VALUES (2, 2, '2026-12-01', 1), (2, 3, '2026-12-02', 0)")
        ' Type 4 is asked for but not registered, so only type 2 comes back: both shops, over both
        ' days.
        Assert.Equal("2:2:2026-12-01,2:2:2026-12-02,2:3:2026-12-01,2:3:2026-12-02",
                     Queued(InsertDataInReportSummaryForReCreateSummary(DbUtil, Cnn, "2,4", "0", "'2026-12-01'", "'2026-12-02'", True)))
        ' Without recreateAllData a shop-day already marked as ended is skipped.
        Assert.Equal("2:2:2026-12-02,2:3:2026-12-01,2:3:2026-12-02",
                     Queued(InsertDataInReportSummaryForReCreateSummary(DbUtil, Cnn, "2", "", "'2026-12-01'", "'2026-12-02'", False)))
        ' One named shop and one day: each registered type gives one entry, and the ended mark
        ' does not hold it back because recreateAllData is True.
        Assert.Equal("1:3:2026-12-01,2:3:2026-12-01",
                     Queued(InsertDataInReportSummaryForReCreateSummary(DbUtil, Cnn, "1,2", "3", "'2026-12-01'", "'2026-12-01'", True)))
    End Sub

    <Fact>
    Public Sub KeyRebuildRewritesOnlyTheQueuedShopDays()
        ' Baseline for both types, over every shop and both days, built before the source rows
        ' change.
        For Each reportType As Integer In {REPORTTYPE_SUMMARYTRAN, REPORTTYPE_SUSHISALEFINAL}
            PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", reportType, Dec1, Dec2)
        Next
        ' Every receipt gains ten customers and every line gets ten times its amount. Any row
        ' rebuilt from source then differs from its baseline, and any row left alone does not.
        Run("UPDATE OrderTransaction SET NoCustomer = NoCustomer + 10; UPDATE OrderDetail SET Amount = Amount * 10")

        ' Queues only shop 2 on 2026-12-01 for both types.
        Dim key As String = Queue({REPORTTYPE_SUMMARYTRAN, REPORTTYPE_SUSHISALEFINAL}, {2}, Dec1, Dec1)
        For Each reportType As Integer In {REPORTTYPE_SUMMARYTRAN, REPORTTYPE_SUSHISALEFINAL}
            ' The dates are Nothing, so only the key can pick the shop-days.
            PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, reportType, Nothing, Nothing)
        Next

        ' Shop 2 on 2026-12-01 is rebuilt from the changed rows; shop 3 keeps the old ones.
        Assert.Equal(23, CInt(Scalar("SELECT TotalCustomer FROM Summary_TranReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND TransactionStatusID = 2")))
        ' Shop 3 is outside the key, so it still shows the pre-update total.
        Assert.Equal(3, CInt(Scalar("SELECT TotalCustomer FROM Summary_TranReport WHERE ShopID = 3 AND SaleDate = '2026-12-01'")))
        ' The total row count fails if the rebuild writes its rows beside the old ones instead of
        ' replacing them.
        Assert.Equal(6, Count("Summary_TranReport"))
        ' Type 9 deletes by shop code (storenum).
        Assert.Equal(70D, CDec(Scalar("SELECT SUM(total) FROM Export_Sales_Final WHERE storenum = 'S01' AND busidate = '2026-12-01'")))
        ' S02's day is outside the key, so its total keeps its baseline value.
        Assert.Equal(2D, CDec(Scalar("SELECT SUM(total) FROM Export_Sales_Final WHERE storenum = 'S02' AND busidate = '2026-12-01'")))
        ' Counts in both export tables guard against duplicated rows after the delete by shop
        ' code.
        Assert.Equal(8, Count("Export_Sales_Final"))
        Assert.Equal(6, Count("Export_Payment_POS"))
    End Sub

    <Fact>
    Public Sub PrepareGeneratesTheUnmarkedShopDaysOnce()
        ' Types 2 and 3 are registered here; the two calls below ask for them by these numbers.
        Register(REPORTTYPE_SUMMARYTRAN, REPORTTYPE_PAYMENTDATA)
        ' Shop 3's 2026-12-01 is already marked as ended for type 2, so preparing it again must
        ' not produce rows.
        Run("INSERT INTO ReportSummaryCreateDate VALUES (2, 3, '2026-12-01', 1)")

        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "2", "0", "'2026-12-01'", "'2026-12-02'")
        Assert.Equal(0, Count("Summary_TranReport", "ShopID = 3 AND SaleDate = '2026-12-01'"))
        ' Three unmarked shop-days are generated. The four type 2 marks are those three plus the
        ' one inserted above.
        Assert.Equal(5, Count("Summary_TranReport"))
        Assert.Equal(4, Count("ReportSummaryCreateDate", "ReportTypeID = 2"))
        ' Preparing leaves nothing behind in the queue.
        Assert.Equal(0, Count("ReportSummaryForReCreateSummary"))
        Dim tran As String = Dump("Summary_TranReport")
        ' Every shop-day is marked by now, so a second run must leave the table byte for byte as
        ' it was.
        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "2", "0", "'2026-12-01'", "'2026-12-02'")
        Assert.Equal(tran, Dump("Summary_TranReport"))

        ' Only type 3 and only shop 3 are asked for, so the payment table holds shop 3 alone, one
        ' row per day here.
        PreGenSummaryDataProcessForSelectShop(DbUtil, Cnn, 1, "3", "3", "'2026-12-01'", "'2026-12-02'")
        Assert.Equal("3,3", CStr(Scalar("SELECT GROUP_CONCAT(ShopID) FROM Summary_PaymentReport")))
        Assert.Equal(2, Count("ReportSummaryCreateDate", "ReportTypeID = 3 AND ShopID = 3"))
        Assert.Equal(0, Count("ReportSummaryForReCreateSummary"))
    End Sub

    <Fact>
    Public Sub Type9KeyRebuildRemarksOnlyItsShopDay()
        Register(REPORTTYPE_SUSHISALEFINAL)
        ' First pass: generates and marks the shop-days that can be marked at this point.
        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "9", "0", "'2026-12-01'", "'2026-12-02'")
        ' Shop 3 ends its open day, and its code is now the text of shop 2's id.
        Run("UPDATE SessionEndDayDetail SET IsEndDay = 1 WHERE ProductLevelID = 3; UPDATE ProductLevel SET ProductLevelCode = '2' WHERE ProductLevelID = 3")

        ' Second pass after the update. The assertion below expects all four shop-days marked as
        ' ended, shop 3's included, even though shop 3's code now equals the text of shop 2's id.
        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "9", "0", "'2026-12-01'", "'2026-12-02'")
        Assert.Equal("2:2026-12-01:1,2:2026-12-02:1,3:2026-12-01:1,3:2026-12-02:1",
                     CStr(Scalar("SELECT GROUP_CONCAT(ShopID, ':', SaleDate, ':', IsEndDay ORDER BY ShopID, SaleDate) FROM ReportSummaryCreateDate")))
        ' With recreateAllData False and every shop-day marked as ended, nothing is left to queue.
        InsertDataInReportSummaryForReCreateSummary(DbUtil, Cnn, "9", "0", "'2026-12-01'", "'2026-12-02'", False)
        Assert.Equal(0, Count("ReportSummaryForReCreateSummary"))
    End Sub

    <Fact>
    Public Sub HourlyKeyRebuildClearsBothHourlyTables()
        ' Baseline for both hourly tables over both shops and both days.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_HOURLYDATA, Dec1, Dec2)
        Dim openTime As String = Dump("Summary_HourlyReport")
        Dim paidTime As String = Dump("Summary_HourlyReport_PaidTime")
        Assert.Equal(6, Count("Summary_HourlyReport_PaidTime"))

        Dim key As String = Queue({REPORTTYPE_HOURLYDATA}, {2, 3}, Dec1, Dec2)
        ' Run twice under the same key: a second rebuild must not add to either table, so each
        ' must match its baseline.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_HOURLYDATA, Nothing, Nothing)
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_HOURLYDATA, Nothing, Nothing)

        Assert.Equal(openTime, Dump("Summary_HourlyReport"))
        Assert.Equal(paidTime, Dump("Summary_HourlyReport_PaidTime"))
    End Sub

    <Fact>
    Public Sub StockOnlyKeyRebuildWritesBackTheStockRows()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_STOCKDATA, Dec1, Dec2)
        Dim stock As String = Dump("Summary_ProductReport_StockOnly")
        Assert.Equal(1, Count("Summary_ProductReport_StockOnly"))

        ' The key queues type 12 without the promotion type 4.
        Dim key As String = Queue({REPORTTYPE_STOCKDATA}, {2}, Dec1, Dec1)
        ' The stock-only table must come back unchanged even though type 4 is not queued with it.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_STOCKDATA, Nothing, Nothing)

        Assert.Equal(stock, Dump("Summary_ProductReport_StockOnly"))
    End Sub

    <Fact>
    Public Sub ProductReportAllKeyRebuildTakesExactlyTheKeyDates()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec1, Dec2)
        Dim all As String = Dump("Summary_ProductReportAll")

        ' Undated, as the key callers pass it, then with a range wider than the key.
        Dim key As String = Queue({REPORTTYPE_SUMMARYDATA}, {2, 3}, Dec1, Dec1)
        ' Undated: only the key can choose the days, so rows for 2026-12-02 must stay as they
        ' were.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_SUMMARYDATA, Nothing, Nothing)
        Assert.Equal(all, Dump("Summary_ProductReportAll"))
        ' With a range wider than the key, the result must still match, so the dates given do not
        ' widen the rebuild beyond the queued days.
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_SUMMARYDATA, Dec1, Dec2)
        Assert.Equal(all, Dump("Summary_ProductReportAll"))
    End Sub

    <Fact>
    Public Sub OneKeyForTypes1_5And12MatchesTheDateRangeRun()
        ' One key covers all three types, and the five tables they fill are compared as a whole.
        Dim types() As Integer = {REPORTTYPE_SUMMARYDATA, REPORTTYPE_HOURLYDATA, REPORTTYPE_STOCKDATA}
        Dim tables() As String = {"Summary_ProductReport", "Summary_ProductReportAll", "Summary_HourlyReport", "Summary_HourlyReport_PaidTime", "Summary_ProductReport_StockOnly"}
        For Each reportType As Integer In types
            PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", reportType, Dec1, Dec2)
        Next
        ' Snapshots of every table from the date-range run, in the same order as tables.
        Dim before() As String = tables.Select(AddressOf Dump).ToArray()

        Dim key As String = Queue(types, {2, 3}, Dec1, Dec2)
        ' Two passes show that running the key again leaves each table unchanged.
        For run As Integer = 1 To 2
            For Each reportType As Integer In types
                PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, reportType, Nothing, Nothing)
            Next
            ' xUnit compares the arrays element by element, so a change in any one table fails the
            ' test.
            Assert.Equal(before, tables.Select(AddressOf Dump).ToArray())
        Next
    End Sub

End Class
