''' <summary>
''' The reference style of addresses.
''' </summary>
Public Enum xlReferenceStyle
    xlA1 = 1
    xlR1C1 = -4150
End Enum
