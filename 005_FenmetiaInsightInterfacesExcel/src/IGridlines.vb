''' <summary>
''' Wraps chart gridlines, exposing a border and a chart format.
''' </summary>
Public Interface IGridlines
    Inherits IExcelObject


    ReadOnly Property Border() As IBorder

    ReadOnly Property Format() As IChartFormat

End Interface
