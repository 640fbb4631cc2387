' Stand-in for the maker's pRoMiSeUtil assembly, which is not to be had: only the shared members
' that src/ imports.

Namespace pRoMiSeUtil

    Public Class pRoMiSeUtil

        ''' <summary>Makes text safe inside a quoted MySQL string literal.</summary>
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>A quoted MySQL date literal, such as '2026-12-01'.</summary>
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A quoted MySQL datetime literal, such as '2026-12-01 13:05:00'.</summary>
        Public Shared Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function CreateNewGUID() As String
            Return Guid.NewGuid().ToString()
        End Function

    End Class

End Namespace
