''' <summary>
''' Declares a form button with position, size, caption characters, font, OnAction and visibility,
''' and a counted, indexed collection whose Add takes left, top, width and height in that order.
''' </summary>
Public Interface IButton
    Inherits IExcelObject

    ReadOnly Property Characters() As ICharacters

    Sub Delete()

    ReadOnly Property Font() As IFont

    Property OnAction() As String

    Property Visible() As Boolean

    Property Top() As Double

    Property Left() As Double

    Property Width() As Double

    Property Height() As Double

End Interface

Public Interface IButtons
    Inherits IExcelObject, IEnumerable(Of IButton)

    Function Add(ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double) As IButton

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IButton

End Interface
