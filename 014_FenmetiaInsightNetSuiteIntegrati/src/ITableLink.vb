''' <summary>
''' Contract that pairs a read-only name with its linked MappingType.
''' </summary>
Public Interface ITableLink

    ReadOnly Property Name As String

    ReadOnly Property MappingType As MappingType

End Interface
