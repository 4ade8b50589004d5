' Stand-in for System.Data.OleDb (OleDbConnection, OleDbCommand, OleDbType), whose Mono build
' throws "not implemented". Only the members 004_NexTDBFileEI calls, over MySqlConnector against
' the MariaDB that stands in for SQL Server. The Sqloledb connection string is mapped as
' stubs/ADODB maps it (Server "host,port", Initial Catalog, UID, PWD); "?" in the SQL is a
' positional parameter, bound in the order the parameters were added.
Imports MySqlConnector

Public Enum OleDbType
    Binary = 128
End Enum

Public Class OleDbConnection
    Friend ReadOnly Conn As New MySqlConnection()

    Sub New(connectionString As String)
        Dim b As New MySqlConnectionStringBuilder With {.SslMode = MySqlSslMode.None, .NoBackslashEscapes = True}
        For Each part As String In connectionString.Split(";"c)
            Dim i As Integer = part.IndexOf("="c)
            If i < 0 Then Continue For
            Dim v As String = part.Substring(i + 1).Trim()
            Select Case part.Substring(0, i).Trim().ToUpperInvariant()
                Case "SERVER"
                    Dim hp As String() = v.Split(","c)
                    b.Server = hp(0).Trim()
                    If hp.Length > 1 Then b.Port = CUInt(hp(1).Trim())
                Case "INITIAL CATALOG" : b.Database = v
                Case "UID", "USER ID" : b.UserID = v
                Case "PWD", "PASSWORD" : b.Password = v
            End Select
        Next
        Conn.ConnectionString = b.ConnectionString
    End Sub

    Public Sub Open()
        Conn.Open()
        Using c As New MySqlCommand("SET sql_mode='MSSQL,NO_BACKSLASH_ESCAPES'", Conn)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Close()
        Conn.Close()
    End Sub
End Class

Public Class OleDbParameter
    Public Property Value As Object
End Class

Public Class OleDbParameterCollection
    Friend ReadOnly Items As New List(Of OleDbParameter)

    Public Function Add(name As String, type As OleDbType, size As Integer) As OleDbParameter
        Dim p As New OleDbParameter()
        Items.Add(p)
        Return p
    End Function
End Class

Public Class OleDbCommand
    Private ReadOnly mSql As String
    Private ReadOnly mConn As OleDbConnection
    Public ReadOnly Property Parameters As New OleDbParameterCollection()

    Sub New(sql As String, connection As OleDbConnection)
        mSql = sql
        mConn = connection
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Using c As New MySqlCommand(mSql, mConn.Conn)
            For Each p In Parameters.Items
                c.Parameters.Add(New MySqlParameter() With {.Value = p.Value})
            Next
            Return c.ExecuteNonQuery()
        End Using
    End Function
End Class
