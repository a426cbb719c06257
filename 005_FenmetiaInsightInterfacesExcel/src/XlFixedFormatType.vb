''' <summary>
''' This is the export target. An unset field selects xlTypePDF, whose value is 0.
''' </summary>
Public Enum XlFixedFormatType
    ''' <summary>
    ''' Excel 2007 Pdf,Use this for Excel 2003 
    ''' </summary>
    xlTypePDF = 0
    ''' <summary>
    ''' Excel 2007 or 2010 (Type XPS)
    ''' </summary>
    xlTypeXPS = 1
End Enum
