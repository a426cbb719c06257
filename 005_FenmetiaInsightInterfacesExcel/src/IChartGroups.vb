''' <summary>
''' Declares a chart group with its drop lines, the counted and indexed collection of groups, and
''' drop lines that expose a border for styling.
''' </summary>
Public Interface IChartGroup
    Inherits IExcelObject

    Property HasDropLines() As Boolean

    ReadOnly Property DropLines() As IDropLines


End Interface


Public Interface IChartGroups
    Inherits IExcelObject, IEnumerable(Of IChartGroup)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IChartGroup


End Interface


Public Interface IDropLines
    Inherits IExcelObject

    ReadOnly Property Border() As IBorder


End Interface
