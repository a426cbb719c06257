' Stands in for ADODB (Microsoft ActiveX Data Objects): the enumerations the Insight parts use,
' with ADO's values.

Public Enum CursorLocationEnum
    ''' <summary>
    ''' This stub has only some of ADO's members in each enumeration, with ADO's values.
    ''' </summary>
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
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

<Flags>
Public Enum FieldAttributeEnum
    adFldUnspecified = -1
    adFldIsNullable = &H20
    adFldMayBeNull = &H40
End Enum

Public Enum DataTypeEnum
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adCurrency = 6
    adDate = 7
    adBoolean = 11
    adTinyInt = 16
    adUnsignedTinyInt = 17
    adUnsignedSmallInt = 18
    adUnsignedInt = 19
    adBigInt = 20
    adUnsignedBigInt = 21
    adChar = 129
    adVarWChar = 202
End Enum
