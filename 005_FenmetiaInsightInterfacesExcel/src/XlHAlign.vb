''' <summary>
''' Horizontal alignment.
''' </summary>
Public Enum XlHAlign
    ''' <summary>
    ''' Center shares -4108 with xlVAlignCenter in XlVAlign.
    ''' </summary>
    xlHAlignCenter = -4108
    xlHAlignDistributed = -4117
    xlHAlignJustify = -4130
    xlHAlignLeft = -4131
    xlHAlignRight = -4152
    xlHAlignGeneral = 1
    xlHAlignFill = 5
    xlHAlignCenterAcrossSelection = 7
End Enum
