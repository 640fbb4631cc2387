' Each test works on a database made afresh from stubs/pos-schema.sql and stubs/sample-data.sql on
' the server named by PREGEN_DB (default: the server that stubs/start-db.sh starts).
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class TestDatabase
    Implements IDisposable

    Protected ReadOnly DbUtil As New CDBUtil
    Protected ReadOnly Cnn As MySqlConnection
    Private ReadOnly TestDb As MySqlConnectionStringBuilder

    Protected Sub New()
        Dim server As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("PREGEN_DB"),
            "Server=127.0.0.1;Port=3307;User Id=pregen;Password=pregen;SslMode=Disabled")) With {.Database = ""}
        TestDb = New MySqlConnectionStringBuilder(server.ConnectionString) With {.Database = "pregen_test"}
        Cnn = New MySqlConnection(server.ConnectionString)
        Cnn.Open()
        Dim stubs As String = Path.Combine(RepositoryRoot(), "stubs")
        Run("DROP DATABASE IF EXISTS pregen_test; CREATE DATABASE pregen_test; USE pregen_test; " &
            File.ReadAllText(Path.Combine(stubs, "pos-schema.sql")) & File.ReadAllText(Path.Combine(stubs, "sample-data.sql")))
    End Sub

    Private Shared Function RepositoryRoot() As String
        Dim folder As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "stubs", "pos-schema.sql"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

    ''' <summary>Registers the report types, named "Type" and their number.</summary>
    Protected Sub Register(ByVal ParamArray reportTypes() As Integer)
        For Each reportType As Integer In reportTypes
            PreGenDataSQL.PreGenSQL.CheckAndInsertSummaryReportType(DbUtil, Cnn, PreGenDataSQL.PreGenSQL.ListReportSummaryReportType(DbUtil, Cnn), reportType, "Type" & reportType, "")
        Next
    End Sub

    ''' <summary>A connection of its own to the test database, as another station opens it.</summary>
    Protected Function OpenConnection() As MySqlConnection
        Dim other As New MySqlConnection(TestDb.ConnectionString)
        other.Open()
        Return other
    End Function

    Protected Sub Run(ByVal sql As String)
        DbUtil.sqlExecute(sql, Cnn)
    End Sub

    ''' <summary>The SQL with its values bound to @p0, @p1, ...</summary>
    Private Function Command(ByVal sql As String, ByVal values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, Cnn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
    Protected Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As MySqlCommand = Command(sql, values)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Protected Function Row(ByVal sql As String, ByVal ParamArray values() As Object) As DataRow
        Dim dt As New DataTable
        Using cmd As MySqlCommand = Command(sql, values), reader As MySqlDataReader = cmd.ExecuteReader()
            dt.Load(reader)
        End Using
        Return dt.Rows(0)
    End Function

    ''' <summary>Every row of the table, one line each, sorted: equal dumps mean equal tables.</summary>
    Protected Function Dump(ByVal table As String) As String
        Dim lines = DbUtil.List("SELECT * FROM " & table, Cnn).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray))
        Return String.Join(vbLf, lines.OrderBy(Function(l) l, StringComparer.Ordinal))
    End Function

    Protected Function Count(ByVal table As String, Optional ByVal where As String = "1=1") As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM " & table & " WHERE " & where))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cnn.Dispose()
    End Sub

End Class
