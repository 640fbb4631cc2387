' Stand-in for the maker's POSDBSQLFront assembly, which is not to be had: only the members that
' src/ calls, looking at the current database.

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        Public Shared Function IsTableExist(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal tableName As String) As Boolean
            Return Count(cnn, "SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table", tableName, "") > 0
        End Function

        Public Shared Function IsFieldNameExist(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal tableName As String, ByVal fieldName As String) As Boolean
            Return Count(cnn, "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table AND COLUMN_NAME = @field", tableName, fieldName) > 0
        End Function

        ''' <summary>Records the text and its time in the ErrorDetail table of the POS schema.</summary>
        Public Shared Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal errorText As String)
            Using cmd As New MySqlCommand("INSERT INTO ErrorDetail(ErrorText, ErrorDateTime) VALUES(@text, @time)", cnn)
                cmd.Parameters.AddWithValue("@text", errorText)
                cmd.Parameters.AddWithValue("@time", Date.Now)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Count(ByVal cnn As MySqlConnection, ByVal sql As String, ByVal tableName As String, ByVal fieldName As String) As Integer
            Using cmd As New MySqlCommand(sql, cnn)
                cmd.Parameters.AddWithValue("@table", tableName)
                cmd.Parameters.AddWithValue("@field", fieldName)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

    End Class

End Namespace
