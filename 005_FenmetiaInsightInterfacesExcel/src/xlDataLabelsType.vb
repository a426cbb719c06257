''' <summary>
''' What a data label shows.
''' </summary>
Public Enum xlDataLabelsType
    xlDataLabelsShowNone = -4142
    xlDataLabelsShowValue = 2
    xlDataLabelsShowLabel = 4
End Enum
