''' <summary>
''' Declares the extended text frame of a shape.
''' </summary>
Public Interface ITextFrame2
    Inherits IExcelObject

#Region "Properties"

    ''' <summary>
    ''' Gets whether the text frame contains text.
    ''' </summary>
    ReadOnly Property HasText As MsoTriState

    ''' <summary>
    ''' Gets the text range of the text frame.
    ''' </summary>
    ReadOnly Property TextRange As ITextRange2

#End Region

End Interface
