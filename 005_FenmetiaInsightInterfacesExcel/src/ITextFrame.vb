''' <summary>
''' Declares the text frame of a shape.
''' </summary>
Public Interface ITextFrame
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Gets a range of characters within the text frame.
    ''' </summary>
    ''' <param name="start">The first character to be returned.</param>
    ''' <param name="Length">The number of characters to be returned.</param>
    Function Characters(Optional ByVal start As Object = Nothing, Optional ByVal Length As Object = Nothing) As ICharacters

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the horizontal alignment of the text.
    ''' </summary>
    Property HorizontalAlignment As XlHAlign

    ''' <summary>
    ''' Gets or sets the distance, in points, between the bottom of the text frame and the bottom of the text.
    ''' </summary>
    Property MarginBottom As Single

    ''' <summary>
    ''' Gets or sets the distance, in points, between the left edge of the text frame and the left edge of the text.
    ''' </summary>
    Property MarginLeft As Single

    ''' <summary>
    ''' Gets or sets the distance, in points, between the right edge of the text frame and the right edge of the text.
    ''' </summary>
    Property MarginRight As Single

    ''' <summary>
    ''' Gets or sets the distance, in points, between the top of the text frame and the top of the text.
    ''' </summary>
    Property MarginTop As Single

    ''' <summary>
    ''' Gets or sets the text orientation.
    ''' </summary>
    Property Orientation As MsoTextOrientation

    ''' <summary>
    ''' Gets or sets the vertical alignment of the text.
    ''' </summary>
    Property VerticalAlignment As XlVAlign

#End Region

End Interface
