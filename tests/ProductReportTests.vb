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
    End Sub

End Class
