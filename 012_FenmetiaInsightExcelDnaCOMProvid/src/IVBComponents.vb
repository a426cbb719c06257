''' <summary>
''' Wraps the VBA project's component collection and each component, so callers get typed interface
''' objects instead of raw COM ones. VBComponents offers a zero-based count-and-index view of the
''' collection and passes its own instance to IndexEnumerator for enumeration. Each indexed item
''' becomes a VBComponent, whose one member leads on to that component's code module.
''' </summary>
Public Class VBComponents
    Inherits ExcelObject
    Implements Interfaces.Excel.IVBComponents

    Sub New(COMObject)
        MyBase.New(COMObject)
    End Sub

    Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    Public ReadOnly Property Count As Integer Implements Interfaces.Excel.IVBComponents.Count
        Get
            Return COMObject.Count()
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As Interfaces.Excel.IVBComponent Implements Interfaces.Excel.IVBComponents.Item
        Get
            ' Callers index from zero while the COM collection counts from one, so index 0 fetches
            ' COM item 1 and index Count - 1 fetches the last item.
            Return Me.GetChildObject(Of VBComponent)(COMObject.Item(index + 1))
        End Get
    End Property


    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Interfaces.Excel.IVBComponent) Implements IEnumerable(Of Interfaces.Excel.IVBComponent).GetEnumerator
        Return New Interfaces.Excel.IndexEnumerator(Of Interfaces.Excel.IVBComponent)(Me)
    End Function

End Class


Public Class VBComponent
    Inherits ExcelObject
    Implements Interfaces.Excel.IVBComponent

    Sub New(COMObject)
        MyBase.New(COMObject)
    End Sub

    Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    Public ReadOnly Property CodeModule As Interfaces.Excel.ICodeModule Implements Interfaces.Excel.IVBComponent.CodeModule
        Get
            Return Me.GetChildObject(Of CodeModule)(COMObject.CodeModule)
        End Get
    End Property

End Class
