Imports PreGenDataSQL.PreGenSQL

' Report settings, the report-type registry, batch and report logs, created-date marks and look-ups.
Public Class SettingsAndLogTests
    Inherits TestDatabase

    Private Function Column(ByVal table As String, ByVal field As String) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @p0 AND COLUMN_NAME = @p1", table, field))
    End Function

    <Fact>
    Public Sub SetUpCreatesTheReportTablesOnceWithOneSettingsRow()
        ' The second call must neither fail on the existing tables nor add a second settings row.
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)

        Assert.Equal(7, Count("information_schema.TABLES", "TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN ('ReportSummarySettingReportType', " &
                              "'ReportSummarySetting', 'ReportBatchLog', 'ReportLog', 'ReportBatchShop', 'ReportSummaryCreateDate', 'ReportSummaryForReCreateSummary')"))
        Assert.Equal(1, Column("ReportSummarySettingReportType", "Description"))
        Assert.Equal(1, Column("ReportSummarySetting", "CreateReportEndDate"))
        ' Adding the three checks together lets one assertion require all three ReportLog columns.
        Assert.Equal(3, Column("ReportLog", "BatchID") + Column("ReportLog", "ReportCalculateStartDate") + Column("ReportLog", "ReportCalculateEndDate"))
        Dim settings As DataTable = GetReportSummarySetting(DbUtil, Cnn)
        Assert.Equal(1, settings.Rows.Count)
        ' A newly created settings row has NoDayForCreateReport 5.
        Assert.Equal(5, CInt(settings.Rows(0)("NoDayForCreateReport")))
    End Sub

    <Fact>
    Public Sub RegistryAddsNewTypesOnlyAndSwitchesAListOfTypes()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        ' The types are registered in the order 5, 3, 1. The listing comes back ordered 1, 3, 5 by
        ' ReportTypeID.
        Register(5, 3, 1)
        ' Type 1 already exists, so the name "Renamed" must not replace Type1; only types not yet
        ' listed are added.
        CheckAndInsertSummaryReportType(DbUtil, Cnn, ListReportSummaryReportType(DbUtil, Cnn), 1, "Renamed", "")
        ' The ID list "1,3" sets IsGenerate to 1 for those two types, and type 5 keeps 0.
        UpdateIsGenDataForReportSummaryReportType(DbUtil, Cnn, 1, "1,3")

        Dim types As DataTable = ListReportSummaryReportType(DbUtil, Cnn)
        Assert.Equal({"1 Type1 1", "3 Type3 1", "5 Type5 0"},
                     types.Rows.Cast(Of DataRow)().Select(Function(r) r("ReportTypeID") & " " & r("SummaryName") & " " & r("IsGenerate")).ToArray())
    End Sub

    <Fact>
    Public Sub SettingsKeepOneRowAndClearTheRange()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        Run("DELETE FROM ReportSummarySetting")
        ' The settings table is empty here, yet afterwards it holds one row with 7, so the update
        ' inserts a row when there is none.
        UpdateNoDayForCreateReport(DbUtil, Cnn, 7)
        Assert.Equal(7, CInt(Scalar("SELECT NoDayForCreateReport FROM ReportSummarySetting")))
        Assert.Equal(1, Count("ReportSummarySetting"))

        Run("UPDATE ReportSummarySetting SET CreateReportStartDate = '2026-12-01', CreateReportEndDate = '2026-12-02'")
        ' Both range dates return to NULL, and the row itself stays.
        ResetStartAndEndDateInReportSummarySetting(DbUtil, Cnn)
        Assert.Equal(1, Count("ReportSummarySetting", "CreateReportStartDate IS NULL AND CreateReportEndDate IS NULL"))
    End Sub

    <Fact>
    Public Sub BatchLogOpensListsShopsAndCloses()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        Dim first As Integer = InsertNewReportBatchLog(DbUtil, Cnn, "'2026-12-15 08:00:00'")
        Dim batchID As Integer = InsertNewReportBatchLog(DbUtil, Cnn, "'2026-12-15 08:30:00'")
        ' Batch IDs are consecutive, and a newly opened batch has Status 1.
        Assert.Equal(first + 1, batchID)
        Assert.Equal(1, CInt(Scalar("SELECT Status FROM ReportBatchLog WHERE BatchID = @p0", batchID)))

        ' Of "2,3,99", only shops 2 and 3 are stored.
        InsertNewReportBatchShop(DbUtil, Cnn, batchID, "2,3,99")
        Assert.Equal("2,3", CStr(Scalar("SELECT GROUP_CONCAT(ShopID ORDER BY ShopID) FROM ReportBatchShop WHERE BatchID = @p0", batchID)))
        ' A second call replaces the batch's shop list instead of adding to it.
        InsertNewReportBatchShop(DbUtil, Cnn, batchID, "3")
        Assert.Equal("3", CStr(Scalar("SELECT GROUP_CONCAT(ShopID) FROM ReportBatchShop WHERE BatchID = @p0", batchID)))

        ' Success sets Status to 2 and EndTime to the given literal.
        UpdateSuccessReportBatchLog(DbUtil, Cnn, batchID, "'2026-12-15 09:00:00'")
        Dim batch As DataRow = Row("SELECT Status, EndTime FROM ReportBatchLog WHERE BatchID = @p0", batchID)
        Assert.Equal(2, CInt(batch("Status")))
        Assert.Equal(New Date(2026, 12, 15, 9, 0, 0), CDate(batch("EndTime")))
    End Sub

    <Fact>
    Public Sub ReportLogClearsAndOnSuccessMarksTheShopDaysOfItsRange()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        ' Seeds created-date marks for report types 1 and 2. Opening a log for type 1 then removes
        ' type 1's mark and keeps type 2's.
        Run("INSERT INTO ReportSummaryCreateDate VALUES (1, 2, '2026-12-01', 1), (2, 2, '2026-12-01', 1)")

        InsertNewReportLog(DbUtil, Cnn, 4, 1, 1, "Start", "'2026-12-15 08:00:00'", "'2026-12-15 08:00:00'", "'2026-12-01'", "'2026-12-02'")
        Assert.Equal(1, Count("ReportLog", "BatchID = 4 AND DataType = 1 AND ReportCalculateEndDate = '2026-12-02'"))
        Assert.Equal("2", CStr(Scalar("SELECT GROUP_CONCAT(ReportTypeID) FROM ReportSummaryCreateDate")))

        ' A log closed with status 3 ("Failed") adds no marks for type 1.
        UpdateReportLog(DbUtil, Cnn, 4, 1, 3, "Failed", "'2026-12-15 08:01:00'", "'2026-12-15 08:01:00'")
        Assert.Equal(0, Count("ReportSummaryCreateDate", "ReportTypeID = 1"))

        ' Status 2 marks every shop for every day of the log's calculate range: 2 shops × 2 days =
        ' 4 marks. All have IsEndDay 1 except shop 3 on 2 December.
        UpdateReportLog(DbUtil, Cnn, 4, 1, 2, "Success", "'2026-12-15 08:02:00'", "'2026-12-15 08:02:00'")
        Assert.Equal("2:2026-12-01:1,2:2026-12-02:1,3:2026-12-01:1,3:2026-12-02:0",
                     CStr(Scalar("SELECT GROUP_CONCAT(ShopID, ':', SaleDate, ':', IsEndDay ORDER BY ShopID, SaleDate) FROM ReportSummaryCreateDate WHERE ReportTypeID = 1")))

        ' With zeros nothing is added, so the 4 new marks plus type 2's mark keep the count at 5.
        InsertNewReportSummaryCreateDateFromBatchID(DbUtil, Cnn, 0, 0)
        Assert.Equal(5, Count("ReportSummaryCreateDate"))
    End Sub

    <Fact>
    Public Sub LookUpsReturnPropertiesAndOpenShopsInCodeOrder()
        Assert.Equal("Sample Cafe", CStr(GetProperty(DbUtil, Cnn).Rows(0)("PropertyValue")))

        Run("INSERT INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName, Deleted, IsShop) VALUES " &
            "(4, 'A01', 'Airport', 0, 1), (5, 'B01', 'Closed', 1, 1), (6, 'C01', 'Warehouse', 0, 0)")
        ' Only rows with IsShop 1 and Deleted 0 are listed, ordered by code. A01 is included; B01
        ' (deleted) and C01 (not a shop) are left out.
        Assert.Equal({"A01", "S01", "S02"}, ListAllShopData(DbUtil, Cnn).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ProductLevelCode"))).ToArray())
    End Sub

    <Fact>
    Public Sub PrepareRecordsAFailingGeneratorWithoutThrowing()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        Register(REPORTTYPE_PAYMENTDATA)
        ' With PayType gone, the payment generator fails inside the prepare step.
        Run("DROP TABLE PayType")

        ' Prepare must catch the failure. It writes an ErrorDetail row naming report type 3 and
        ' adds no created-date marks.
        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "3", "0", "'2026-12-01'", "'2026-12-02'")

        Assert.Contains("ReportType = 3", CStr(Scalar("SELECT ErrorText FROM ErrorDetail")))
        Assert.Equal(0, Count("ReportSummaryCreateDate"))
    End Sub

    <Fact>
    Public Sub PrepareDoesNothingWithoutTheCreatedDateTable()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        Register(REPORTTYPE_SUMMARYTRAN)
        ' Without the created-date table, Prepare must generate nothing: no Summary_TranReport
        ' table, no re-create rows and no logged error.
        Run("DROP TABLE ReportSummaryCreateDate")

        PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "2", "0", "'2026-12-01'", "'2026-12-02'")

        Assert.Equal(0, Count("information_schema.TABLES", "TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'Summary_TranReport'"))
        Assert.Equal(0, Count("ReportSummaryForReCreateSummary") + Count("ErrorDetail"))
    End Sub

    <Fact>
    Public Sub DummyTranRecordsTheFailingStepAndThrows()
        Run("DROP TABLE PayType")

        ' Unlike Prepare, this generator lets the MySqlException escape after logging it. The
        ' logged text starts with the failing step's name and its script.
        Assert.ThrowsAny(Of MySqlException)(Sub() GenSummary_DummyTranAndDummyTranPayment(DbUtil, Cnn, "", "'2026-12-01'", "'2026-12-02'"))

        Assert.StartsWith("Insert Data To DummyTranPayment : Script : INSERT INTO DummyTranPayment", CStr(Scalar("SELECT ErrorText FROM ErrorDetail")))
    End Sub

End Class
