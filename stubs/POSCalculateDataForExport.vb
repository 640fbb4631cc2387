' Stand-in for the maker's POSCalculateDataForExport assembly, which is not to be had: only the two
' members that src/ calls. They refill Export_Sale_OrderDetail and Export_Sale_OrderTransaction,
' splitting each VAT-inclusive amount of a receipt's order lines with the receipt's VATPercent.

Namespace POSCalculateDataForExport

    Public Class POSCalculateDataForExport

        ''' <summary>Refills the export split of every receipt from startDate to endDate; shopID -1 takes every shop.</summary>
        Public Shared Sub CalculateDataForExportForAllDay(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal startDate As Date, ByVal endDate As Date, ByVal shopID As Integer, ByRef output As String)
            output = Calculate(cnn, "ot.SaleDate >= @start AND ot.SaleDate <= @end AND (@shop = -1 OR ot.ShopID = @shop)",
                               New MySqlParameter("@start", startDate.Date), New MySqlParameter("@end", endDate.Date), New MySqlParameter("@shop", shopID))
        End Sub

        ''' <summary>Refills the export split of the shop-days queued under the key for report type 19.</summary>
        Public Shared Sub CalculateSaleDataForExportForReportKeyFromPreGenData(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal reportKey As String, ByRef output As String)
            output = Calculate(cnn, "EXISTS (SELECT 1 FROM ReportSummaryForReCreateSummary rc WHERE rc.ReCreateKey = @key AND rc.ReportTypeID = @type AND rc.ShopID = ot.ShopID AND rc.SaleDate = ot.SaleDate)",
                               New MySqlParameter("@key", reportKey), New MySqlParameter("@type", 19))
        End Sub

        Private Shared Function Calculate(ByVal cnn As MySqlConnection, ByVal scope As String, ByVal ParamArray parameters() As MySqlParameter) As String
            Dim receipts As String = " FROM OrderTransaction ot WHERE ot.ReceiptID > 0 AND " & scope
            Execute(cnn, "CREATE TABLE IF NOT EXISTS Export_Sale_OrderDetail (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, " &
                    "TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "SalePriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', SalePriceVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "ServiceChargeBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', ServiceChargeVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)) ENGINE = InnoDB")
            Execute(cnn, "CREATE TABLE IF NOT EXISTS Export_Sale_OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, " &
                    "TotalRetailPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', TotalRetailPriceVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "DiscountPriceBeforeVAT decimal(20,4) NOT NULL DEFAULT '0', DiscountPriceVAT decimal(20,4) NOT NULL DEFAULT '0', " &
                    "PRIMARY KEY (TransactionID, ComputerID)) ENGINE = InnoDB")
            For Each table As String In New String() {"Export_Sale_OrderDetail", "Export_Sale_OrderTransaction"}
                Execute(cnn, "DELETE e FROM " & table & " e INNER JOIN (SELECT ot.TransactionID, ot.ComputerID" & receipts & ") r " &
                        "ON e.TransactionID = r.TransactionID AND e.ComputerID = r.ComputerID", parameters)
            Next

            ' Each amount is split as before VAT = ROUND(amount * 100 / (100 + VATPercent), 4) and
            ' VAT = amount - before VAT. The receipt's service charge and its VAT are shared over the
            ' lines in proportion to each line's sale price.
            Dim lines As Integer = Execute(cnn, "INSERT INTO Export_Sale_OrderDetail(TransactionID, ComputerID, OrderDetailID, TotalRetailPriceBeforeVAT, TotalRetailPriceVAT, " &
                    "SalePriceBeforeVAT, SalePriceVAT, DiscountPriceBeforeVAT, DiscountPriceVAT, ServiceChargeBeforeVAT, ServiceChargeVAT) " &
                    "SELECT l.TransactionID, l.ComputerID, l.OrderDetailID, " &
                    "ROUND(l.TotalRetailPrice * 100 / (100 + l.VATPercent), 4), l.TotalRetailPrice - ROUND(l.TotalRetailPrice * 100 / (100 + l.VATPercent), 4), " &
                    "ROUND(l.SalePrice * 100 / (100 + l.VATPercent), 4), l.SalePrice - ROUND(l.SalePrice * 100 / (100 + l.VATPercent), 4), " &
                    "ROUND(l.Discount * 100 / (100 + l.VATPercent), 4), l.Discount - ROUND(l.Discount * 100 / (100 + l.VATPercent), 4), " &
                    "IF(l.ReceiptSalePrice = 0, 0, ROUND(l.ServiceCharge * l.SalePrice / l.ReceiptSalePrice, 4)), " &
                    "IF(l.ReceiptSalePrice = 0, 0, ROUND(l.ServiceChargeVAT * l.SalePrice / l.ReceiptSalePrice, 4)) " &
                    "FROM (SELECT odd.TransactionID, odd.ComputerID, odd.OrderDetailID, r.VATPercent, r.ServiceCharge, r.ServiceChargeVAT, " &
                    "odd.TotalRetailPrice, odd.SalePrice, odd.TotalRetailPrice - odd.SalePrice AS Discount, " &
                    "SUM(odd.SalePrice) OVER (PARTITION BY odd.TransactionID, odd.ComputerID) AS ReceiptSalePrice " &
                    "FROM (SELECT ot.TransactionID, ot.ComputerID, ot.VATPercent, ot.ServiceCharge, ot.ServiceChargeVAT" & receipts & ") r " &
                    "INNER JOIN OrderDiscountDetail odd ON odd.TransactionID = r.TransactionID AND odd.ComputerID = r.ComputerID) l", parameters)

            Dim transactions As Integer = Execute(cnn, "INSERT INTO Export_Sale_OrderTransaction(TransactionID, ComputerID, TotalRetailPriceBeforeVAT, TotalRetailPriceVAT, " &
                    "DiscountPriceBeforeVAT, DiscountPriceVAT) " &
                    "SELECT e.TransactionID, e.ComputerID, SUM(e.TotalRetailPriceBeforeVAT), SUM(e.TotalRetailPriceVAT), SUM(e.DiscountPriceBeforeVAT), SUM(e.DiscountPriceVAT) " &
                    "FROM Export_Sale_OrderDetail e INNER JOIN (SELECT ot.TransactionID, ot.ComputerID" & receipts & ") r " &
                    "ON e.TransactionID = r.TransactionID AND e.ComputerID = r.ComputerID GROUP BY e.TransactionID, e.ComputerID", parameters)
            Return lines & " order lines and " & transactions & " receipts written to Export_Sale_OrderDetail and Export_Sale_OrderTransaction"
        End Function

        Private Shared Function Execute(ByVal cnn As MySqlConnection, ByVal sql As String, ByVal ParamArray parameters() As MySqlParameter) As Integer
            Using cmd As New MySqlCommand(sql, cnn)
                For Each parameter As MySqlParameter In parameters
                    cmd.Parameters.Add(parameter.Clone())
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
