''' <summary>
''' Declares the components of a Visual Basic project. Items count from 0.
''' </summary>
Public Interface IVBComponents
    Inherits IEnumerable(Of IVBComponent)

    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(index As Integer) As IVBComponent

End Interface
