''' <summary>
''' Gives each test a fresh database made from src/schema.sql, on the server that QCOMMON_CONNECTION
''' names (this machine as root when unset), and drops it after the test.
''' </summary>
Public MustInherit Class DatabaseTest
    Implements IDisposable

    Protected ReadOnly DbName As String = "qcore_test_" & Guid.NewGuid().ToString("N")
    Protected ReadOnly Access As New UserAccess

    Protected Sub New()
        Execute("", "CREATE DATABASE " & DbName, {})
        Query(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    End Sub

    ''' <summary>Runs sql in the test's database with values bound to @p0, @p1, ... and returns its rows.</summary>
    Protected Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Return Execute(DbName, sql, values)
    End Function

    Private Shared Function Execute(ByVal database As String, ByVal sql As String, ByVal values() As Object) As DataTable
        Dim builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("QCOMMON_CONNECTION"), "Server=localhost;User ID=root"))
        builder.Database = database
        Dim table As New DataTable
        Using conn As New MySqlConnection(builder.ConnectionString), cmd As New MySqlCommand(sql, conn), adapter As New MySqlDataAdapter(cmd)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("", "DROP DATABASE " & DbName, {})
    End Sub
End Class
