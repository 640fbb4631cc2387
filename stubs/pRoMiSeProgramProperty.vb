' Stand-in for the maker's pRoMiSeProgramProperty assembly, which is not to be had: only the
' member that src/ calls.

Namespace pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction

        ''' <summary>PropertyValue of ProgramPropertyValue for the ids given, else the default.</summary>
        Public Shared Function GetProgramPropertyValueInDB(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal programTypeID As Integer, ByVal propertyID As Integer, ByVal keyID As Integer, ByVal defaultValue As String) As String
            Using cmd As New MySqlCommand("SELECT PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID = @type AND PropertyID = @property AND KeyID = @key", cnn)
                cmd.Parameters.AddWithValue("@type", programTypeID)
                cmd.Parameters.AddWithValue("@property", propertyID)
                cmd.Parameters.AddWithValue("@key", keyID)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
                Return value.ToString()
            End Using
        End Function

    End Class

End Namespace
