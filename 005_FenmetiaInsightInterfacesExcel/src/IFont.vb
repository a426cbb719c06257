''' <summary>
''' Wraps a font's name, integer size, bold, italic and underline flags, and its Color and
''' ColorIndex.
''' </summary>
Public Interface IFont
    Inherits IExcelObject

    Property Bold() As Boolean


    Property Color() As Integer


    Property ColorIndex() As Integer


    Property Italic() As Boolean

    Property Name() As String


    Property Size() As Integer

    Property Underline() As Boolean

End Interface
