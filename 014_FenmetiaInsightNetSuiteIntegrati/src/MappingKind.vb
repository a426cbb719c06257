''' <summary>
''' Three mapping kinds; Single is bracketed because it is a Visual Basic type keyword.
''' </summary>
Public Enum MappingKind

    [Single]

    Table

    PivotTable

End Enum
