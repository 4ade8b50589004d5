' Stands in for the ADODB COM library over MariaDB: Recordset. Every recordset holds its rows in
' memory (client cursor semantics); while it has an ActiveConnection, Update, UpdateBatch and Delete
' are written back to the base table(s) by key, optimistically.
Imports System.Runtime.InteropServices

Friend Class Row
    Public Values(), Original() As Object
    Public Changed() As Boolean
    Public IsNew As Boolean

    Sub New(n As Integer)
        Values = Enumerable.Repeat(Of Object)(DBNull.Value, n).ToArray()
        Original = CType(Values.Clone(), Object())
        Changed = New Boolean(n - 1) {}
    End Sub
End Class

Public Class Recordset
    Private ReadOnly _fields As Fields
    Private ReadOnly _rows As New List(Of Row)
    Private _view As New List(Of Row)
    Private _pos, _back, _state As Integer
    Private _deleted As Boolean
    Private _pending As Row
    Private _conn As Connection
    Private _source As Object = ""
    Private _filter As Object = 0
    Private _crit As Crit
    Private _sort As String = ""
    Private _sortKeys As New List(Of KeyValuePair(Of Integer, Boolean))

    ''' <summary>
    ''' None of these four properties changes behaviour: every recordset loads all rows, allows Sort
    ''' and Filter, and reports a true RecordCount. ADO gives RecordCount -1 on a forward-only
    ''' server cursor and needs adUseClient for Sort.
    ''' </summary>
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
    Public Property LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly
    Public Property CacheSize As Integer = 1

    Public Sub New()
        _fields = New Fields(Me)
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return _fields
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Return _fields(Index)
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return _state
        End Get
    End Property

    Public Property Source As Object
        Get
            Return _source
        End Get
        Set(value As Object)
            _source = If(value, "")
        End Set
    End Property

    ''' <summary>Nothing disconnects (also on a closed recordset); rows, Filter and Sort stay in memory.</summary>
    Public Property ActiveConnection As Object
        Get
            Return _conn
        End Get
        Set(value As Object)
            ' A connection string becomes Nothing here, which disconnects the recordset, whereas
            ' ADO accepts a connection string and opens its own connection.
            _conn = TryCast(value, Connection)
        End Set
    End Property

    ''' <summary>With a connection (given or preset) runs Source and loads all rows; without one
    ''' opens the appended fields as an empty in-memory recordset.</summary>
    Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
        If _state <> 0 Then Throw Ado.Fail(3705, "Operation is not allowed when the object is open.")
        If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
        If LockType <> LockTypeEnum.adLockUnspecified Then Me.LockType = LockType
        If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
        If Source IsNot Nothing Then Me.Source = Source
        If _conn IsNot Nothing Then
            Load(_conn, CStr(_source))
        ElseIf _fields.Count = 0 Then
            Throw Ado.Fail(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.")
        Else
            _rows.Clear()
            Opened()
        End If
    End Sub

    ''' <summary>Runs sql on conn; opens this recordset when it gives rows. Returns the rows affected (-1 for rows).</summary>
    Friend Function Load(conn As Connection, sql As String) As Integer
        Try
            Using cmd = conn.NewCommand(sql), rd = cmd.ExecuteReader()
                Do While rd.FieldCount = 0
                    If Not rd.NextResult() Then Return rd.RecordsAffected
                Loop
                _fields.List.Clear()
                For Each c As DataRow In rd.GetSchemaTable().Rows
                    _fields.List.Add(New Field(Me, _fields.Count, c))
                Next
                _rows.Clear()
                Do While rd.Read()
                    Dim r As New Row(rd.FieldCount)
                    rd.GetValues(r.Values)
                    r.Values.CopyTo(r.Original, 0)
                    _rows.Add(r)
                Loop
            End Using
        Catch ex As Exception
            Throw Ado.Map(ex)
        End Try
        _conn = conn
        _source = sql
        Opened()
        Return -1
    End Function

    Private Sub Opened()
        _state = 1
        _pending = Nothing
        _crit = Nothing
        _filter = 0
        _sort = ""
        _sortKeys.Clear()
        Refresh()
    End Sub

    Public Sub Close()
        CheckOpen()
        ' An edit in progress is dropped silently, whereas ADO raises an error until Update or
        ' CancelUpdate is called.
        _state = 0
        _rows.Clear()
        _view.Clear()
        _pending = Nothing
    End Sub

    Private Sub CheckOpen()
        If _state = 0 Then Throw Ado.Fail(3704, "Operation is not allowed when the object is closed.")
    End Sub

    Friend Function Current() As Row
        CheckOpen()
        If _deleted OrElse _pos < 0 OrElse _pos >= _view.Count Then Throw Ado.Fail(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
        Return _view(_pos)
    End Function

    Friend Sub SetValue(i As Integer, v As Object)
        Dim r = Current()
        r.Values(i) = v
        r.Changed(i) = True
        _pending = r
    End Sub

    Public ReadOnly Property BOF As Boolean
        Get
            CheckOpen()
            Return _view.Count = 0 OrElse _pos < 0
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            CheckOpen()
            Return _view.Count = 0 OrElse _pos >= _view.Count
        End Get
    End Property

    ''' <summary>The number of rows that pass the current Filter.</summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            CheckOpen()
            Return _view.Count
        End Get
    End Property

    ''' <summary>
    ''' MoveNext is the only navigation method. ADO's MoveFirst, MoveLast, MovePrevious, Move, Find
    ''' and Bookmark have no counterpart, so moving back needs AbsolutePosition.
    ''' </summary>
    Public Sub MoveNext()
        If EOF Then Throw Ado.Fail(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
        Flush()
        If _deleted Then _deleted = False Else _pos += 1
    End Sub

    ''' <summary>1-based; -1 when empty, -2 at BOF, -3 at EOF.</summary>
    Public Property AbsolutePosition As Integer
        Get
            CheckOpen()
            If _view.Count = 0 Then Return -1
            If _pos < 0 Then Return -2
            If _pos >= _view.Count Then Return -3
            Return _pos + 1
        End Get
        Set(value As Integer)
            CheckOpen()
            If value < 1 OrElse value > _view.Count Then Throw Ado.Fail(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
            Flush()
            _pos = value - 1
            _deleted = False
        End Set
    End Property

    ''' <summary>0 (adFilterNone) when none, else the criteria string. Setting it moves to the first visible row.</summary>
    Public Property Filter As Object
        Get
            Return _filter
        End Get
        Set(value As Object)
            CheckOpen()
            Dim s As String = ""
            ' Only 0 clears the filter. ADO's other FilterGroupEnum values, such as
            ' adFilterPendingRecords, become a number string that the parser rejects, and an array
            ' of bookmarks fails CStr, so both raise an error instead of filtering.
            If value IsNot Nothing AndAlso Not IsDBNull(value) Then s = CStr(If(TypeOf value Is [Enum], CInt(value), value)).Trim()
            Dim c As Crit = Nothing
            If s <> "" AndAlso s <> "0" Then c = FilterParser.Parse(s, _fields)
            Flush()
            _crit = c
            _filter = If(c Is Nothing, CObj(0), s)
            Refresh()
        End Set
    End Property

    ''' <summary>"f [ASC|DESC][, f2 [ASC|DESC]]"; setting it moves to the first row.</summary>
    Public Property Sort As String
        Get
            Return _sort
        End Get
        Set(value As String)
            CheckOpen()
            Dim keys As New List(Of KeyValuePair(Of Integer, Boolean))
            For Each part In If(value, "").Split(","c)
                Dim w = part.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If w.Length = 0 Then Continue For
                keys.Add(New KeyValuePair(Of Integer, Boolean)(_fields(w(0).Trim("["c, "]"c)).Ordinal, w.Length > 1 AndAlso w(1).ToUpperInvariant() = "DESC"))
            Next
            Flush()
            _sort = If(value, "")
            _sortKeys = keys
            Refresh()
        End Set
    End Property

    Private Sub Refresh()
        Dim q As IEnumerable(Of Row) = _rows
        If _crit IsNot Nothing Then q = q.Where(Function(r) _crit.Test(r))
        Dim o As IOrderedEnumerable(Of Row) = Nothing
        For Each k In _sortKeys
            Dim i = k.Key
            If o Is Nothing Then
                o = If(k.Value, q.OrderByDescending(Function(r) r.Values(i), ValueOrder.Instance), q.OrderBy(Function(r) r.Values(i), ValueOrder.Instance))
            Else
                o = If(k.Value, o.ThenByDescending(Function(r) r.Values(i), ValueOrder.Instance), o.ThenBy(Function(r) r.Values(i), ValueOrder.Instance))
            End If
        Next
        _view = If(o, q).ToList()
        _pos = 0
        _deleted = False
    End Sub

    Public Sub AddNew()
        CheckOpen()
        Flush()
        Dim r As New Row(_fields.Count) With {.IsNew = True}
        _rows.Add(r)
        _back = _pos
        _view.Add(r)
        _pos = _view.Count - 1
        _deleted = False
        _pending = r
    End Sub

    ''' <summary>Saves the pending row: to the database while connected, else only in memory.</summary>
    Public Sub Update()
        CheckOpen()
        If _pending IsNot Nothing Then Save(_pending)
    End Sub

    Public Sub UpdateBatch()
        CheckOpen()
        For Each r In _rows.Where(Function(x) x.IsNew OrElse x.Changed.Contains(True)).ToList()
            Save(r)
        Next
    End Sub

    Private Sub Flush()
        If _pending IsNot Nothing Then Save(_pending)
    End Sub

    Private Sub Save(r As Row)
        If _conn IsNot Nothing Then Write(r)
        r.Values.CopyTo(r.Original, 0)
        Array.Clear(r.Changed, 0, r.Changed.Length)
        r.IsNew = False
        If _pending Is r Then _pending = Nothing
    End Sub

    Public Sub CancelUpdate()
        CheckOpen()
        Dim r = _pending
        If r Is Nothing Then Return
        _pending = Nothing
        If r.IsNew Then
            _rows.Remove(r)
            _view.Remove(r)
            _pos = Math.Min(_back, _view.Count)
        Else
            r.Original.CopyTo(r.Values, 0)
            Array.Clear(r.Changed, 0, r.Changed.Length)
        End If
    End Sub

    ''' <summary>Removes the current row (from the database too while connected); the position stays until the next move.</summary>
    Public Sub Delete(Optional AffectRecords As AffectEnum = AffectEnum.adAffectCurrent)
        ' AffectRecords is ignored, so only the current row is removed, even where ADO with
        ' adAffectGroup would delete every row that passes the Filter.
        Dim r = Current()
        If _conn IsNot Nothing AndAlso Not r.IsNew Then
            For Each t In Tables(_fields.List)
                Exec(r, "DELETE FROM " & t.Key, t.Key, Nothing)
            Next
        End If
        If _pending Is r Then _pending = Nothing
        _rows.Remove(r)
        _view.RemoveAt(_pos)
        _deleted = True
    End Sub

    Private Shared Function Tables(fs As IEnumerable(Of Field)) As IEnumerable(Of IGrouping(Of String, Field))
        Return fs.Where(Function(f) f.BaseTable <> "").GroupBy(Function(f) f.BaseTable)
    End Function

    ''' <summary>INSERT of the assigned columns of a new row, or UPDATE of the changed ones, per base table.</summary>
    Private Sub Write(r As Row)
        For Each t In Tables(_fields.List.Where(Function(f) r.Changed(f.Ordinal)))
            Dim setCols = t.ToList()
            If r.IsNew Then
                Using cmd = _conn.NewCommand("")
                    cmd.CommandText = "INSERT INTO " & t.Key & " (" & String.Join(",", setCols.Select(Function(f) Q(f.BaseColumn))) & ") VALUES (" & String.Join(",", setCols.Select(Function(f) Param(cmd, r.Values(f.Ordinal)))) & ")"
                    Run(cmd)
                End Using
            Else
                Exec(r, "UPDATE " & t.Key & " SET ", t.Key, setCols)
            End If
        Next
    End Sub

    ''' <summary>Runs an UPDATE/DELETE on table whose WHERE holds the original values of its key
    ''' columns (all its columns when none is a key) and of setCols; raises when no row matches.</summary>
    Private Sub Exec(r As Row, head As String, table As String, setCols As List(Of Field))
        Dim mine = _fields.List.Where(Function(f) f.BaseTable = table).ToList()
        Dim whereCols = mine.Where(Function(f) f.IsKey).ToList()
        If whereCols.Count = 0 Then whereCols = mine
        If setCols IsNot Nothing Then whereCols = whereCols.Union(setCols).ToList()
        Using cmd = _conn.NewCommand("")
            Dim sql = head
            If setCols IsNot Nothing Then sql &= String.Join(",", setCols.Select(Function(f) Q(f.BaseColumn) & "=" & Param(cmd, r.Values(f.Ordinal))))
            cmd.CommandText = sql & " WHERE " & String.Join(" AND ", whereCols.Select(Function(f) Q(f.BaseColumn) & "<=>" & Param(cmd, r.Original(f.Ordinal))))
            If Run(cmd) = 0 Then Throw New COMException("Row cannot be located for updating. Some values may have been changed since it was last read.", &H80040E38)
        End Using
    End Sub

    Private Shared Function Run(cmd As MySqlConnector.MySqlCommand) As Integer
        Try
            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw Ado.Map(ex)
        End Try
    End Function

    Private Shared Function Param(cmd As MySqlConnector.MySqlCommand, v As Object) As String
        Dim n = "@p" & cmd.Parameters.Count
        cmd.Parameters.AddWithValue(n, v)
        Return n
    End Function

    Friend Shared Function Q(name As String) As String
        Return "`" & name.Replace("`", "``") & "`"
    End Function
End Class

Public Class RecordsetClass
    Inherits Recordset
End Class
