''' <summary>
''' The source of a list object.
''' </summary>
Public Enum xlListObjectSourceType
    xlSrcExternal = 0
    xlSrcRange = 1
    xlSrcXml = 2
    xlSrcQuery = 3
End Enum
