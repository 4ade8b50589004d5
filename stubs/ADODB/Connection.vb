' Stands in for the ADODB COM library over MariaDB: Connection, with the Sqloledb connection string
' mapped to MySqlConnector, the three SQL adaptations MariaDB needs, and ADO's error codes.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Class Connection
    Private _cn As MySqlConnection
    Private _state As Integer

    Public Property ConnectionString As String = ""
    Public Property CommandTimeout As Integer = 30
    Public Property ConnectionTimeout As Integer = 15

    Public ReadOnly Property State As Integer
        Get
            Return _state
        End Get
    End Property

    ''' <summary>
    ''' ADO's Open also takes UserID, Password and Options arguments; here the credentials can come
    ''' only from the connection string.
    ''' </summary>
    Public Sub Open(Optional ConnectionString As String = "")
        If _state <> 0 Then Throw Ado.Fail(3705, "Operation is not allowed when the object is open.")
        If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
        Dim b As New MySqlConnectionStringBuilder With {.SslMode = MySqlSslMode.None, .TreatTinyAsBoolean = False,
            .ConvertZeroDateTime = True, .UseAffectedRows = False, .GuidFormat = MySqlGuidFormat.None, .NoBackslashEscapes = True,
            .ConnectionTimeout = CUInt(Math.Max(ConnectionTimeout, 0))}
        Dim hasServer As Boolean
        ' Only Server, Initial Catalog, UID or User ID, and PWD or Password are read. Provider and
        ' every other key, such as Integrated Security, are ignored, whereas ADO chooses the OLE
        ' DB provider from Provider.
        For Each part In Me.ConnectionString.Split(";"c)
            Dim i = part.IndexOf("="c)
            If i < 0 Then Continue For
            Dim v = part.Substring(i + 1).Trim()
            Select Case part.Substring(0, i).Trim().ToUpperInvariant()
                Case "SERVER"
                    ' SQL Server's "host,port"
                    Dim hp = v.Split(","c)
                    b.Server = hp(0).Trim()
                    If hp.Length > 1 Then b.Port = CUInt(hp(1).Trim())
                    hasServer = True
                Case "INITIAL CATALOG" : b.Database = v
                Case "UID", "USER ID" : b.UserID = v
                Case "PWD", "PASSWORD" : b.Password = v
            End Select
        Next
        If Not hasServer Then Throw New COMException("Provider cannot be found. It may not be properly installed.", &H80004005)
        Dim cn As New MySqlConnection(b.ConnectionString)
        Try
            cn.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode='MSSQL,NO_BACKSLASH_ESCAPES'", cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            cn.Dispose()
            Throw New COMException(ex.Message, &H80004005)
        End Try
        _cn = cn
        _state = 1
    End Sub

    Public Sub Close()
        If _state = 0 Then Throw Ado.Fail(3704, "Operation is not allowed when the object is closed.")
        _state = 0
        _cn.Dispose()
        _cn = Nothing
    End Sub

    ''' <summary>Runs sql; returns an open Recordset when it gives rows, else a closed one.</summary>
    Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
        Dim rs As New Recordset
        ' Options is ignored, so adExecuteNoRecords and the command-type flags change nothing: the
        ' SQL always runs as command text, and any rows it returns are loaded.
        RecordsAffected = rs.Load(Me, CommandText)
        Return rs
    End Function

    Friend Function NewCommand(sql As String) As MySqlCommand
        If _state = 0 Then Throw Ado.Fail(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.")
        Return New MySqlCommand(Ado.Adapt(sql), _cn) With {.CommandTimeout = CommandTimeout}
    End Function
End Class

Public Class ConnectionClass
    Inherits Connection
End Class

Friend Module Ado
    ''' <summary>ADO's own errors (3021, 3265, 3704 ...) as their HRESULT &H800A0000 + n.</summary>
    Friend Function Fail(n As Integer, msg As String) As COMException
        Return New COMException(msg, &H800A0000 Or n)
    End Function

    ''' <summary>Transient failures give &H80004005 (callers retry on it), a timeout &H80040E31, the rest &H80040E14.</summary>
    Friend Function Map(ex As Exception) As Exception
        If TypeOf ex Is COMException Then Return ex
        Dim m = TryCast(ex, MySqlException)
        Dim hr As Integer = &H80040E14
        If m IsNot Nothing AndAlso m.ErrorCode = MySqlErrorCode.CommandTimeoutExpired Then
            hr = &H80040E31
        ElseIf m IsNot Nothing AndAlso (m.IsTransient OrElse m.Number < 1000 OrElse m.Number = 1053 OrElse m.Number = 1927 OrElse m.Number = 2006 OrElse m.Number = 2013) Then
            hr = &H80004005
        ElseIf TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is TimeoutException Then
            hr = &H80004005
        End If
        Return New COMException(ex.Message, hr)
    End Function

    Private ReadOnly NoLock As New Regex("\s+WITH\s*\(\s*NOLOCK\s*\)", RegexOptions.IgnoreCase)
    Private ReadOnly Top As New Regex("^(\s*SELECT\s+)TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
    Private ReadOnly UpdFrom As New Regex("^\s*UPDATE\s+\S+\s+SET\s+(?<set>[^']+?)\s+FROM\s+(?<from>\S+\s+(INNER\s+|LEFT\s+(OUTER\s+)?)?JOIN\s.+?)(?<where>\s+WHERE\s.+)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>Only TOP n, WITH (NOLOCK) and T-SQL UPDATE ... FROM ... JOIN are adapted; the rest runs under sql_mode MSSQL.</summary>
    Friend Function Adapt(sql As String) As String
        sql = NoLock.Replace(sql, "")
        Dim t = Top.Match(sql)
        If t.Success Then sql = t.Groups(1).Value & sql.Substring(t.Length).TrimEnd() & " LIMIT " & t.Groups(2).Value
        Dim u = UpdFrom.Match(sql)
        If u.Success Then sql = "UPDATE " & u.Groups("from").Value & " SET " & u.Groups("set").Value & u.Groups("where").Value
        Return sql
    End Function
End Module
