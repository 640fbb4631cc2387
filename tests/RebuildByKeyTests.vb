Imports PreGenDataSQL.PreGenSQL

' A rebuild of the shop-days queued under a key must leave each table as a date-range run of the
' same days leaves it, however often it runs.
Public Class RebuildByKeyTests
    Inherits TestDatabase

    Private Shared ReadOnly Dec1 As New Date(2026, 12, 1)
    Private Shared ReadOnly Dec2 As New Date(2026, 12, 2)

    Public Sub New()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
    End Sub

    Private Function Queue(ByVal reportTypes() As Integer, ByVal shops() As Integer, ByVal startDate As Date, ByVal endDate As Date) As String
        Return InsertDataToReportSummaryCreateDate(DbUtil, Cnn, reportTypes, shops, startDate, endDate)
    End Function

    <Fact>
    Public Sub HourlyKeyRebuildClearsBothHourlyTables()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_HOURLYDATA, Dec1, Dec2)
        Dim openTime As String = Dump("Summary_HourlyReport")
        Dim paidTime As String = Dump("Summary_HourlyReport_PaidTime")
        Assert.Equal(6, Count("Summary_HourlyReport_PaidTime"))

        Dim key As String = Queue({REPORTTYPE_HOURLYDATA}, {2, 3}, Dec1, Dec2)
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
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_STOCKDATA, Nothing, Nothing)

        Assert.Equal(stock, Dump("Summary_ProductReport_StockOnly"))
    End Sub

    <Fact>
    Public Sub ProductReportAllKeyRebuildTakesExactlyTheKeyDates()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec1, Dec2)
        Dim all As String = Dump("Summary_ProductReportAll")

        ' Undated, as the key callers pass it, then with a range wider than the key.
        Dim key As String = Queue({REPORTTYPE_SUMMARYDATA}, {2, 3}, Dec1, Dec1)
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_SUMMARYDATA, Nothing, Nothing)
        Assert.Equal(all, Dump("Summary_ProductReportAll"))
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, REPORTTYPE_SUMMARYDATA, Dec1, Dec2)
        Assert.Equal(all, Dump("Summary_ProductReportAll"))
    End Sub

    <Fact>
    Public Sub OneKeyForTypes1_5And12MatchesTheDateRangeRun()
        Dim types() As Integer = {REPORTTYPE_SUMMARYDATA, REPORTTYPE_HOURLYDATA, REPORTTYPE_STOCKDATA}
        Dim tables() As String = {"Summary_ProductReport", "Summary_ProductReportAll", "Summary_HourlyReport", "Summary_HourlyReport_PaidTime", "Summary_ProductReport_StockOnly"}
        For Each reportType As Integer In types
            PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", reportType, Dec1, Dec2)
        Next
        Dim before() As String = tables.Select(AddressOf Dump).ToArray()

        Dim key As String = Queue(types, {2, 3}, Dec1, Dec2)
        For run As Integer = 1 To 2
            For Each reportType As Integer In types
                PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, key, reportType, Nothing, Nothing)
            Next
            Assert.Equal(before, tables.Select(AddressOf Dump).ToArray())
        Next
    End Sub

End Class
