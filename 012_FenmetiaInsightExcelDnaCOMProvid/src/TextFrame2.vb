''' <summary>
''' Wraps a shape's newer text frame, exposing whether it holds text and returning its text range as
''' a TextRange2 child.
''' </summary>
Public Class TextFrame2
    Inherits ExcelObject
    Implements Interfaces.Excel.ITextFrame2

    Public Sub New(COMTextFrame2 As Object, parent As ExcelObject)
        MyBase.New(COMTextFrame2, parent)
    End Sub

    Public ReadOnly Property HasText As Interfaces.Excel.msoTriState Implements Interfaces.Excel.ITextFrame2.HasText
        Get
            ' Comes back as a tri-state number straight from COM and is not turned into a Boolean.
            Return COMObject.HasText
        End Get
    End Property

    Public ReadOnly Property TextRange As Interfaces.Excel.ITextRange2 Implements Interfaces.Excel.ITextFrame2.TextRange
        Get
            Return Me.GetChildObject(Of TextRange2)(COMObject.TextRange)
        End Get
    End Property

End Class
