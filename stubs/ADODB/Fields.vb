' Stands in for the ADODB COM library over MariaDB: Fields and Field, with ADO's type codes,
' sizes, attributes and value conversions.
Imports System.Runtime.InteropServices

Public Class Fields
    Private ReadOnly _rs As Recordset
    Friend ReadOnly List As New List(Of Field)

    Friend Sub New(rs As Recordset)
        _rs = rs
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>By name without regard to case, or by 0-based index.</summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                For Each f In List
                    If String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return f
                Next
            ElseIf Index IsNot Nothing AndAlso Convert.GetTypeCode(Index) >= TypeCode.SByte AndAlso Convert.GetTypeCode(Index) <= TypeCode.Decimal Then
                Dim i = CInt(Index)
                If i >= 0 AndAlso i < List.Count Then Return List(i)
            End If
            Throw Ado.Fail(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.")
        End Get
    End Property

    ''' <summary>Fields of a fabricated recordset, before Open; they report adFldUpdatable.</summary>
    Public Sub Append(Name As String, Type As DataTypeEnum, Optional DefinedSize As Integer = 0, Optional Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified, Optional FieldValue As Object = Nothing)
        If _rs.State <> 0 Then Throw Ado.Fail(3219, "Operation is not allowed in this context.")
        If List.Any(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)) Then Throw Ado.Fail(3367, "Object is already in collection. Cannot append.")
        List.Add(New Field(_rs, List.Count, Name, Type, DefinedSize, If(Attrib = FieldAttributeEnum.adFldUnspecified, 0, CInt(Attrib)) Or FieldAttributeEnum.adFldUpdatable))
    End Sub
End Class

Public Class Field
    Private ReadOnly _rs As Recordset
    Friend ReadOnly Ordinal As Integer
    Friend BaseTable As String = "", BaseColumn As String = "", IsKey As Boolean

    Public ReadOnly Property Name As String
    Public ReadOnly Property Type As DataTypeEnum
    Public ReadOnly Property DefinedSize As Integer
    Public ReadOnly Property Attributes As Integer

    Friend Sub New(rs As Recordset, ordinal As Integer, name As String, type As DataTypeEnum, size As Integer, attrs As Integer)
        _rs = rs
        Me.Ordinal = ordinal
        Me.Name = name
        Me.Type = type
        DefinedSize = size
        Attributes = attrs
    End Sub

    ''' <summary>A column of a query, from MySqlConnector's schema table.</summary>
    Friend Sub New(rs As Recordset, ordinal As Integer, c As DataRow)
        _rs = rs
        Me.Ordinal = ordinal
        Name = CStr(c("ColumnName"))
        Dim size = If(IsDBNull(c("ColumnSize")), 0, CInt(c("ColumnSize")))
        Dim isLong = Equals(c("IsLong"), True) OrElse size <= 0
        Dim t = CType(c("DataType"), System.Type)
        Select Case System.Type.GetTypeCode(t)
            Case TypeCode.String : Type = If(isLong, DataTypeEnum.adLongVarChar, DataTypeEnum.adVarChar)
            Case TypeCode.SByte, TypeCode.Byte : Type = DataTypeEnum.adTinyInt : size = 1
            Case TypeCode.Int16, TypeCode.UInt16 : Type = DataTypeEnum.adSmallInt : size = 2
            Case TypeCode.Int32, TypeCode.UInt32 : Type = DataTypeEnum.adInteger : size = 4
            Case TypeCode.Int64, TypeCode.UInt64 : Type = DataTypeEnum.adBigInt : size = 8
            Case TypeCode.Single : Type = DataTypeEnum.adSingle : size = 4
            Case TypeCode.Double : Type = DataTypeEnum.adDouble : size = 8
            Case TypeCode.Decimal : Type = DataTypeEnum.adNumeric : size = 19
            Case TypeCode.DateTime : Type = DataTypeEnum.adDBTimeStamp : size = 16
            Case Else
                If t Is GetType(Byte()) Then
                    Type = If(isLong, DataTypeEnum.adLongVarBinary, DataTypeEnum.adVarBinary)
                Else
                    Type = If(t Is GetType(TimeSpan), DataTypeEnum.adDBTime, DataTypeEnum.adVariant)
                    size = 16
                End If
        End Select
        DefinedSize = If(Type = DataTypeEnum.adLongVarChar OrElse Type = DataTypeEnum.adLongVarBinary, 2147483647, size)
        Dim table = "" & c("BaseTableName").ToString(), schema = "" & c("BaseSchemaName").ToString()
        BaseColumn = "" & c("BaseColumnName").ToString()
        If table <> "" AndAlso BaseColumn <> "" Then
            BaseTable = If(schema <> "", Recordset.Q(schema) & ".", "") & Recordset.Q(table)
            ' Only adFldUpdatable, adFldIsNullable and adFldMayBeNull are ever set. ADO also
            ' reports flags such as adFldFixed, adFldLong and adFldKeyColumn, so callers that test
            ' those flags never see them here.
            Attributes = FieldAttributeEnum.adFldUpdatable
        End If
        IsKey = Equals(c("IsKey"), True)
        If Not Equals(c("AllowDBNull"), False) Then Attributes = Attributes Or FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldMayBeNull
    End Sub

    ''' <summary>Of the current row; DBNull for NULL.</summary>
    Public Property Value As Object
        Get
            ' ADO's Field also offers OriginalValue, UnderlyingValue, Precision and NumericScale.
            ' Here the values read from the database are kept in Row.Original, but no member
            ' exposes them.
            Return _rs.Current().Values(Ordinal)
        End Get
        Set(value As Object)
            ' Nothing checks the recordset's LockType or this field's adFldUpdatable attribute, so
            ' a value can be assigned on an adLockReadOnly recordset, where ADO raises an error.
            _rs.SetValue(Ordinal, Coerce(value))
        End Set
    End Property

    Public ReadOnly Property ActualSize As Integer
        Get
            Dim v = Value
            If IsDBNull(v) Then Return 0
            If TypeOf v Is Byte() Then Return CType(v, Byte()).Length
            If TypeOf v Is String Then Return CStr(v).Length
            Return DefinedSize
        End Get
    End Property

    ''' <summary>The value converted to this field's type as ADO converts a Variant; a Field gives its Value.
    ''' Nothing is COM's Empty: it becomes the type's empty value ("", 0, the zero date), not Null.</summary>
    Private Function Coerce(v As Object) As Object
        If TypeOf v Is Field Then v = CType(v, Field).Value
        If IsDBNull(v) Then Return DBNull.Value
        Try
            Select Case Type
                Case DataTypeEnum.adBSTR, DataTypeEnum.adChar, DataTypeEnum.adWChar, DataTypeEnum.adVarChar, DataTypeEnum.adLongVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                    Dim s = "" & CStr(v)
                    If DefinedSize > 0 AndAlso s.Length > DefinedSize Then Throw New OverflowException()
                    Return s
                Case DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt : Return CShort(v)
                Case DataTypeEnum.adInteger : Return CInt(v)
                Case DataTypeEnum.adBigInt : Return CLng(v)
                Case DataTypeEnum.adSingle : Return CSng(v)
                Case DataTypeEnum.adDouble : Return CDbl(v)
                Case DataTypeEnum.adCurrency, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric, DataTypeEnum.adVarNumeric : Return CDec(v)
                Case DataTypeEnum.adDate, DataTypeEnum.adFileTime, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp
                    Select Case Convert.GetTypeCode(v)
                        Case TypeCode.DateTime, TypeCode.Object : Return v
                        Case TypeCode.String : Return CDate(v)
                        Case Else : Return DateTime.FromOADate(CDbl(v)) ' a number is an OLE date: 1 is 31.12.1899
                    End Select
                Case DataTypeEnum.adVarBinary, DataTypeEnum.adLongVarBinary
                    If TypeOf v Is String Then Return Text.Encoding.UTF8.GetBytes(CStr(v))
                    Return CType(v, Byte())
                Case Else : Return v
            End Select
        Catch ex As Exception
            Throw New COMException("Multiple-step operation generated errors. Check each status value.", &H80040E21)
        End Try
    End Function
End Class
