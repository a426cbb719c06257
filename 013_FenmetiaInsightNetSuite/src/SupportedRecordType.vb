''' <summary>
''' Marked Flags, so Budget Or Journal is 3, and Invalid (0) means no type is set.
''' </summary>
<Flags>
Public Enum SupportedRecordType
    Invalid = 0
    Budget = 1
    Journal = 2
End Enum
