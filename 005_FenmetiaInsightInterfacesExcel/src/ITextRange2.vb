''' <summary>
''' Declares the text range of an extended text frame.
''' </summary>
Public Interface ITextRange2
    Inherits IExcelObject

End Interface
