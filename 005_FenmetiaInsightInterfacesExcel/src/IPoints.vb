''' <summary>
''' Provides declaration of a collection of chart points.
''' </summary>
Public Interface IPoints
    Inherits IExcelObject
    Inherits IEnumerable(Of IPoint)

#Region "Methods"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the count of the points.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets the point by index.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As IPoint

#End Region

End Interface
