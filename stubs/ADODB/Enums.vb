' Stands in for the ADODB COM library over MariaDB: the enums the callers use, with ADO's values.

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    ''' <summary>
    ''' ADO's LockTypeEnum also has adLockBatchOptimistic (4), which is absent here.
    ''' </summary>
    adLockOptimistic = 3
End Enum

Public Enum DataTypeEnum
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adCurrency = 6
    adDate = 7
    adBSTR = 8
    adVariant = 12
    adDecimal = 14
    adTinyInt = 16
    adBigInt = 20
    adFileTime = 64
    adChar = 129
    adWChar = 130
    adNumeric = 131
    adDBDate = 133
    adDBTime = 134
    adDBTimeStamp = 135
    adChapter = 136
    adVarNumeric = 139
    adVarChar = 200
    adLongVarChar = 201
    adVarWChar = 202
    adLongVarWChar = 203
    adVarBinary = 204
    adLongVarBinary = 205
End Enum

Public Enum FieldAttributeEnum
    adFldUnspecified = -1
    adFldUpdatable = 4
    adFldIsNullable = &H20
    adFldMayBeNull = &H40
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum FilterGroupEnum
    adFilterNone = 0
End Enum

Public Enum AffectEnum
    adAffectCurrent = 1
End Enum
