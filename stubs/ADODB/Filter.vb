' Stands in for the ADODB COM library over MariaDB: the criteria of Recordset.Filter, evaluated in
' memory, and the order of values used by Filter and Sort.
Imports System.Globalization

''' <summary>A parsed criterion: AND/OR of two others, or "field op value" (Value Nothing = null).</summary>
Friend Class Crit
    Public Op As String
    Public L, R As Crit
    Public Ordinal As Integer
    Public Value As Object

    Function Test(row As Row) As Boolean
        If Op = "AND" Then Return L.Test(row) AndAlso R.Test(row)
        If Op = "OR" Then Return L.Test(row) OrElse R.Test(row)
        Dim v = row.Values(Ordinal)
        ' Null equals only "= null"; it never matches '' or any other value.
        If v Is Nothing OrElse IsDBNull(v) Then Return Value Is Nothing AndAlso Op = "="
        If Value Is Nothing Then Return Op = "<>"
        Dim c As Integer
        Try
            c = ValueOrder.Compare(v, Value)
        Catch
            Return False
        End Try
        Select Case Op
            Case "=" : Return c = 0
            Case "<>" : Return c <> 0
            Case "<" : Return c < 0
            Case "<=" : Return c <= 0
            Case ">" : Return c > 0
            Case Else : Return c >= 0
        End Select
    End Function
End Class

''' <summary>Criteria: field op value, joined with AND/OR (any case) and parentheses. Values are
''' 'text', numbers, null, or #dates# in the current culture's short-date format.</summary>
Friend Class FilterParser
    Private ReadOnly _s As String
    Private ReadOnly _fields As Fields
    Private _p As Integer

    Private Sub New(s As String, fields As Fields)
        _s = s
        _fields = fields
    End Sub

    Friend Shared Function Parse(s As String, fields As Fields) As Crit
        Dim x As New FilterParser(s, fields)
        Dim c = x.ParseOr()
        x.Skip()
        If x._p < s.Length Then Throw Bad()
        Return c
    End Function

    Private Shared Function Bad() As Exception
        Return Ado.Fail(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
    End Function

    Private Sub Skip()
        While _p < _s.Length AndAlso Char.IsWhiteSpace(_s(_p))
            _p += 1
        End While
    End Sub

    Private Function Word(w As String) As Boolean
        Skip()
        Dim e = _p + w.Length
        If e >= _s.Length OrElse String.Compare(_s, _p, w, 0, w.Length, StringComparison.OrdinalIgnoreCase) <> 0 OrElse Not (Char.IsWhiteSpace(_s(e)) OrElse _s(e) = "("c) Then Return False
        _p = e
        Return True
    End Function

    ''' <summary>
    ''' AND binds tighter than OR here, and parentheses may nest freely. ADO gives AND and OR no
    ''' precedence and refuses an OR group that is joined to another clause by AND.
    ''' </summary>
    Private Function ParseOr() As Crit
        Dim c = ParseAnd()
        While Word("OR")
            c = New Crit With {.Op = "OR", .L = c, .R = ParseAnd()}
        End While
        Return c
    End Function

    Private Function ParseAnd() As Crit
        Dim c = ParseTerm()
        While Word("AND")
            c = New Crit With {.Op = "AND", .L = c, .R = ParseTerm()}
        End While
        Return c
    End Function

    Private Function ParseTerm() As Crit
        Skip()
        If _p < _s.Length AndAlso _s(_p) = "("c Then
            _p += 1
            Dim inner = ParseOr()
            Skip()
            If _p >= _s.Length OrElse _s(_p) <> ")"c Then Throw Bad()
            _p += 1
            Return inner
        End If
        Dim name = Token()
        If name.StartsWith("[") AndAlso name.EndsWith("]") Then name = name.Substring(1, name.Length - 2)
        Skip()
        Dim op = ""
        ' There is no LIKE operator, so an ADO criterion such as Name LIKE 'A*' finds no operator
        ' here and raises error 3001.
        For Each o In {"<=", ">=", "<>", "=", "<", ">"}
            If String.CompareOrdinal(_s, _p, o, 0, o.Length) = 0 Then op = o : Exit For
        Next
        If name = "" OrElse op = "" Then Throw Bad()
        _p += op.Length
        Skip()
        Dim value As Object
        If _p < _s.Length AndAlso _s(_p) = "'"c Then
            Dim sb As New Text.StringBuilder
            Do
                _p += 1
                If _p >= _s.Length Then Throw Bad()
                If _s(_p) = "'"c Then
                    If _p + 1 < _s.Length AndAlso _s(_p + 1) = "'"c Then _p += 1 Else Exit Do
                End If
                sb.Append(_s(_p))
            Loop
            _p += 1
            value = sb.ToString()
        Else
            Dim t = Token()
            Dim d As Double, dt As Date
            If t.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                value = Nothing
            ElseIf Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                value = d
            ElseIf t.Length > 2 AndAlso t.StartsWith("#") AndAlso t.EndsWith("#") AndAlso Date.TryParse(t.Trim("#"c), CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then
                value = dt
            Else
                Throw Bad()
            End If
        End If
        Return New Crit With {.Op = op, .Ordinal = _fields(name).Ordinal, .Value = value}
    End Function

    ''' <summary>A bare word: up to white space, a parenthesis, a quote or an operator.</summary>
    Private Function Token() As String
        Dim start = _p
        While _p < _s.Length AndAlso Not Char.IsWhiteSpace(_s(_p)) AndAlso "()'=<>".IndexOf(_s(_p)) < 0
            _p += 1
        End While
        Return _s.Substring(start, _p - start)
    End Function
End Class

''' <summary>Orders values as the column's type does: numbers and dates by value, text without
''' regard to case or trailing blanks; Null first.</summary>
Friend Class ValueOrder
    Implements IComparer(Of Object)

    Friend Shared ReadOnly Instance As New ValueOrder

    Friend Shared Function Compare(a As Object, b As Object) As Integer
        Dim an = a Is Nothing OrElse IsDBNull(a), bn = b Is Nothing OrElse IsDBNull(b)
        If an OrElse bn Then Return If(an, 0, 1) - If(bn, 0, 1)
        If TypeOf a Is Date Then Return Date.Compare(CDate(a), CDate(b))
        Dim tc = Convert.GetTypeCode(a)
        If tc >= TypeCode.SByte AndAlso tc <= TypeCode.Decimal Then Return CDbl(a).CompareTo(CDbl(b))
        Return String.Compare(CStr(a).TrimEnd(), CStr(b).TrimEnd(), StringComparison.CurrentCultureIgnoreCase)
    End Function

    Private Function CompareObjects(a As Object, b As Object) As Integer Implements IComparer(Of Object).Compare
        Try
            Return Compare(a, b)
        Catch
            Return 0
        End Try
    End Function
End Class
