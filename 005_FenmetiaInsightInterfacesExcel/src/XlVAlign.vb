''' <summary>
''' Vertical alignment.
''' </summary>
Public Enum XlVAlign
    xlVAlignBottom = -4107
    xlVAlignCenter = -4108
    xlVAlignDistributed = -4117
    xlVAlignJustify = -4130
    xlVAlignTop = -4160
End Enum
