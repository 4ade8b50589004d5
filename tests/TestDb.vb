Imports MySqlConnector

' The tests' own SQL against the MariaDB of database/start.sh (sql_mode as stubs/ADODB sets it);
' values go in as parameters @p0, @p1 ...
Friend Module TestDb
    Friend Sub Exec(database As String, sql As String, ParamArray values() As Object)
        Run(database, sql, values, Function(c) c.ExecuteNonQuery())
    End Sub

    ' The first column of the first row as text ("" for no row or NULL).
    Friend Function Scalar(database As String, sql As String, ParamArray values() As Object) As String
        Return "" & Run(database, sql, values, Function(c) c.ExecuteScalar())
    End Function

    Private Function Run(database As String, sql As String, values() As Object, act As Func(Of MySqlCommand, Object)) As Object
        Using cn As New MySqlConnection("Server=127.0.0.1;Port=53306;User ID=sa;Password=NexT2026;SslMode=None;NoBackslashEscapes=true;Database=" & database)
            cn.Open()
            Call New MySqlCommand("SET SESSION sql_mode='MSSQL,NO_BACKSLASH_ESCAPES'", cn).ExecuteNonQuery()
            Dim cmd As New MySqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return act(cmd)
        End Using
    End Function
End Module
