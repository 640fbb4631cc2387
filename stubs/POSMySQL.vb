' Stand-in for the maker's POSMySQL assembly, which is not to be had: only the members that
' src/ calls, running the SQL on the caller's open MySQL connection.

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>Runs the SQL and returns the rows affected; a database error is thrown.</summary>
        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection) As Integer
            Using cmd As New MySqlCommand(sql, cnn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(New MySqlCommand(sql, cnn))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

    End Class

End Namespace

Namespace POSMySQL.SQL.ShopDBTableName

    ''' <summary>Names of the tables and columns that the report SQL is built from.</summary>
    Public Class ShopDBTableName
        Public Const TableName_ReportSummaryForReCreateSummary As String = "ReportSummaryForReCreateSummary"
        Public Const ReportSummaryForReCreateSummary_ReCreateKey As String = "ReCreateKey"
        Public Const ReportSummaryForReCreateSummary_ReportTypeID As String = "ReportTypeID"
        Public Const ReportSummaryForReCreateSummary_ShopID As String = "ShopID"
        Public Const ReportSummaryForReCreateSummary_SaleDate As String = "SaleDate"
        Public Const ProductReportSale_ShopID As String = "ShopID"
        Public Const ProductReportSale_SaleDate As String = "SaleDate"
        Public Const ProductSummary_ShopID As String = "ShopID"
        Public Const ProductSummary_SaleDate As String = "SaleDate"
        Public Const SaleSummary_ShopID As String = "ShopID"
        Public Const SaleSummary_SaleDate As String = "SaleDate"
    End Class

End Namespace
