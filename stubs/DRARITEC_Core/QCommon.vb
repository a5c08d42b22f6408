' Stand-in for the maker's DRARITEC_Core library, which can't be had here. It holds only the QCommon
' members that QCore calls, and hands each statement on to a MySQL-dialect server (MariaDB) through
' MySqlConnector.

''' <summary>
''' Runs SQL in the database dbName on the server that the environment variable QCOMMON_CONNECTION
''' names (a MySQL connection string without a database); unset, it is this machine as root.
''' </summary>
Public Class QCommon
    Private Function Connect(ByVal dbName As String) As MySqlConnection
        Dim builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("QCOMMON_CONNECTION"), "Server=localhost;User ID=root"))
        builder.Database = dbName
        Dim conn As New MySqlConnection(builder.ConnectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>Returns the rows that sqlStmt reads.</summary>
    Public Function GetSQLQuery(ByVal sqlStmt As String, ByVal dbName As String) As DataTable
        Dim table As New DataTable
        Using conn = Connect(dbName), adapter As New MySqlDataAdapter(sqlStmt, conn)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>Executes sqlStmt; any error is thrown to the caller.</summary>
    Public Sub RunSQL(ByVal sqlStmt As String, ByVal dbName As String)
        Using conn = Connect(dbName), cmd As New MySqlCommand(sqlStmt, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
