' Wraps an Excel Shapes collection COM object as IShapes, creating shapes and looking them up
' while returning each result as a Shape wrapper from GetChildObject. It also implements
' IIndexEnumerable so that IndexEnumerator can walk the collection through Count and the
' zero-based Item indexer.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Shapes
    Inherits ExcelObject
    Implements IShapes, IIndexEnumerable(Of IShape)


    Public Sub New(COMShapes As Object, parent As ExcelObject)
        MyBase.New(COMShapes, parent)
    End Sub

    Function AddChart() As IShape Implements IShapes.AddChart
        Return GetChildObject(Of Shape)(COMObject.AddChart())
    End Function

    Function AddLabel(orientation As msoTextOrientation, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As IShape Implements IShapes.AddLabel
        Return GetChildObject(Of Shape)(COMObject.AddLabel(orientation, left, top, width, height))
    End Function

    Function AddShape(type As MsoAutoShapeType, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As IShape Implements IShapes.AddShape
        Return GetChildObject(Of Shape)(COMObject.AddShape(type, left, top, width, height))
    End Function

    Public ReadOnly Property Count() As Integer Implements IShapes.Count, IIndexEnumerable(Of IShape).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As IShape Implements IShapes.Item, IIndexEnumerable(Of IShape).Item
        Get
            ' Callers index from zero while the COM collection starts at one, so index 0 fetches
            ' COM item 1 and index Count - 1 fetches the last shape.
            Return GetChildObject(Of Shape)(COMObject.Item(index + 1))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As IShape Implements IShapes.Item
        Get
            ' A lookup by name is passed to Excel unchanged, with no offset.
            Return GetChildObject(Of Shape)(COMObject.Item(name))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' The non-generic enumerator reuses the generic one, so both iterate the same way.
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of IShape) Implements System.Collections.Generic.IEnumerable(Of IShape).GetEnumerator
        Return New IndexEnumerator(Of IShape)(Me)
    End Function

End Class
