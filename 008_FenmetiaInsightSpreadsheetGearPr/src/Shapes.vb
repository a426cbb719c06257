Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The drawing objects of an engine sheet. The engine draws nothing, so shapes cannot be added.
''' </summary>
Public Class Shapes
    Inherits ExcelObject
    Implements IShapes

    Private ReadOnly _shapes As SpreadsheetGear.Shapes.IShapes

    Friend Sub New(ByVal shapes As SpreadsheetGear.Shapes.IShapes)
        _shapes = shapes
    End Sub

    Public Overrides ReadOnly Property Application As IApplication
        Get
            ' Throws on every read, so the application cannot be reached through a Shapes object.
            Throw New NotImplementedException()
        End Get
    End Property

    Public Function AddChart() As IShape Implements IShapes.AddChart
        ' AddChart, AddLabel and AddShape throw before any argument is read, so the shape count
        ' never changes through this class.
        Throw New NotImplementedException()
    End Function

    Public Function AddLabel(orientation As MsoTextOrientation, left As Single, top As Single, width As Single, height As Single) As IShape Implements IShapes.AddLabel
        Throw New NotImplementedException()
    End Function

    Public Function AddShape(type As MsoAutoShapeType, left As Single, top As Single, width As Single, height As Single) As IShape Implements IShapes.AddShape
        Throw New NotImplementedException()
    End Function

    Public ReadOnly Property Count As Integer Implements IShapes.Count
        Get
            Return _shapes.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts from 0, as the engine does.
    ''' </summary>
    Public ReadOnly Property Item(index As Integer) As IShape Implements IShapes.Item
        Get
            ' The index goes straight to the engine collection. With Count = 3 the valid indexes
            ' are 0, 1 and 2. Each call wraps the engine shape in a new Shape.
            Return New Shape(_shapes(index))
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no shape has the name.
    ''' </summary>
    Public ReadOnly Property Item(name As String) As IShape Implements IShapes.Item
        Get
            ' This is a linear scan using VB's = operator, so case sensitivity follows the
            ' project's Option Compare. When names repeat, the first match in engine order wins.
            Dim found = _shapes.Cast(Of SpreadsheetGear.Shapes.IShape)().FirstOrDefault(Function(s) s.Name = name)
            If found Is Nothing Then Return Nothing
            Return New Shape(found)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of IShape) Implements IEnumerable(Of IShape).GetEnumerator
        ' This is lazy. The engine collection is walked only as the caller moves through it, and
        ' each step wraps a new Shape.
        Return _shapes.Cast(Of SpreadsheetGear.Shapes.IShape)().Select(Function(s) CType(New Shape(s), IShape)).GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
