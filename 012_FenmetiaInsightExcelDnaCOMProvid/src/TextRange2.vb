''' <summary>
''' Holds a text range from TextFrame2 under its parent and adds no members of its own.
''' </summary>
Public Class TextRange2
    Inherits ExcelObject
    Implements Interfaces.Excel.ITextRange2

    Public Sub New(COMTextRange2 As Object, parent As ExcelObject)
        MyBase.New(COMTextRange2, parent)
    End Sub

End Class
