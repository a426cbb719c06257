Public Enum CustomFieldType
    JournalHeader
    JournalLine
    Budget
    ' The names the mapping side uses for the same two kinds.
    Transaction = JournalHeader
    LineItem = JournalLine
End Enum

''' <summary>
''' A default instance has Nothing for Name and Value and JournalHeader, the enum's 0, for
''' CustomFieldType.
''' </summary>
Public Structure CustomSegmentDefinition
    Public Name As String
    Public Value As String
    Public CustomFieldType As CustomFieldType
End Structure
