Imports PreGenDataSQL.PreGenSQL

Public Class ProductReportTests
    Inherits TestDatabase

    Private Shared ReadOnly Dec1 As New Date(2026, 12, 1)
    Private Shared ReadOnly Dec2 As New Date(2026, 12, 2)

    <Fact>
    Public Sub SummaryDataFillsProductReportPerProductShopAndDay()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec1, Dec2)

        ' Shop 2 sold two coffees at 50 with a member discount of 10 on 2026-12-01.
        Dim coffee As DataRow = Row("SELECT Amount, TotalRetailPrice, SalePrice, MemberDiscount, ProductName, ShopCode FROM Summary_ProductReport " &
                                           "WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND ProductID = 1 AND TransactionStatusID = 2")
        Assert.Equal(2D, CDec(coffee("Amount")))
        Assert.Equal(100D, CDec(coffee("TotalRetailPrice")))
        Assert.Equal(90D, CDec(coffee("SalePrice")))
        Assert.Equal(10D, CDec(coffee("MemberDiscount")))
        Assert.Equal("Coffee", CStr(coffee("ProductName")))
        Assert.Equal("S01", CStr(coffee("ShopCode")))
        ' The run's own group and department orderings go with it.
        Assert.Equal(0, Count("information_schema.TABLES", "TABLE_SCHEMA = DATABASE() AND TABLE_NAME LIKE 'dummy%ordering\_%'"))
    End Sub

    <Fact>
    Public Sub SummaryDataNamesBySaleModeLeavesOutSetChoicesAndSumsAllShops()
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec1, Dec2)

        ' Take Away puts its prefix before the name, Delivery after it.
        Assert.Equal("TA-Tea", CStr(Scalar("SELECT ProductName FROM Summary_ProductReport WHERE ShopID = 2 AND ProductID = 2")))
        Assert.Equal("Coffee(D)", CStr(Scalar("SELECT ProductName FROM Summary_ProductReport WHERE ShopID = 3 AND SaleDate = '2026-12-02'")))
        ' The set's choice (ProductSetType -1) is left out, the set itself (7) is kept.
        Assert.Equal("4", CStr(Scalar("SELECT GROUP_CONCAT(ProductID) FROM Summary_ProductReport WHERE SaleDate = '2026-12-02' AND ShopID = 2")))
        ' Both shops' dine-in coffee of 2026-12-01 in one row: 2 + 1 cups, 90 + 50.
        Dim coffee As DataRow = Row("SELECT Amount, SalePrice FROM Summary_ProductReportAll WHERE SaleDate = '2026-12-01' AND ProductName = 'Coffee'")
        Assert.Equal({3D, 140D}, {CDec(coffee("Amount")), CDec(coffee("SalePrice"))})

        ' Rows from before VATPercent get the company's VAT when the column is added.
        Run("ALTER TABLE Summary_ProductReportAll DROP VATPercent")
        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec2, Dec2)
        Assert.Equal(7D, CDec(Scalar("SELECT VATPercent FROM Summary_ProductReportAll WHERE SaleDate = '2026-12-01' AND ProductName = 'Coffee'")))
    End Sub

    <Fact>
    Public Sub SummaryDataFillsTheBeforeVatColumnsFromTheExportSplitWhenSetTo()
        CheckAndCreateSummarySettingReportTypeAndReportLog(DbUtil, Cnn)
        Register(REPORTTYPE_CALCULATESALEDATAFOREXPORT)
        Run("INSERT INTO ProgramPropertyValue VALUES (9, 1, 5, '1')")

        PreGenSummaryDataProcessToDatabase(DbUtil, Cnn, "", REPORTTYPE_SUMMARYDATA, Dec1, Dec2)

        ' Two coffees sold for 90 at 7 % VAT; the lunch set carries the service charge 10 + 0.70.
        Dim coffee As DataRow = Row("SELECT Sale_SalePriceBeforeVAT, Sale_SalePriceVAT, Sale_DiscountPriceBeforeVAT FROM Summary_ProductReport WHERE ShopID = 2 AND SaleDate = '2026-12-01' AND ProductID = 1")
        Assert.Equal({84.1121D, 5.8879D, 9.3458D}, {CDec(coffee(0)), CDec(coffee(1)), CDec(coffee(2))})
        Dim lunch As DataRow = Row("SELECT Sale_ServiceChargeBeforeVAT, Sale_ServiceChargeVAT FROM Summary_ProductReportAll WHERE ProductID = 4")
        Assert.Equal({10D, 0.7D}, {CDec(lunch(0)), CDec(lunch(1))})
    End Sub

End Class
