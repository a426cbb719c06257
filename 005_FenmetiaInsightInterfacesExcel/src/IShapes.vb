''' <summary>
''' Declares the interface for the shapes collection.
''' </summary>
Public Interface IShapes
    Inherits IExcelObject
    Inherits IEnumerable(Of IShape)


#Region "Methods"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Adds a defined chart type.
    ''' </summary>
    Function AddChart() As IShape


    ''' <summary>
    ''' Adds a label.
    ''' </summary>
    Function AddLabel(orientation As MsoTextOrientation, left As Single, top As Single, width As Single, height As Single) As IShape

    ''' <summary>
    ''' Adds a defined shape types.
    ''' </summary>
    Function AddShape(type As MsoAutoShapeType, left As Single, top As Single, width As Single, height As Single) As IShape


    ''' <summary>
    ''' Gets the number of shapes in the collection.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets the shape from the list by their index.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As IShape

    ''' <summary>
    ''' Gets the shape from the list by their name.
    ''' </summary>
    Default ReadOnly Property Item(name As String) As IShape

#End Region

End Interface
