Imports Fenmetia.Insight.Interfaces.Excel.Enumerations

''' <summary>
''' Provides declaration of the Tick Labels object.
''' </summary>
Public Interface ITickLabels
    Inherits IExcelObject

#Region "Properties"

    ''' <summary>
    ''' Gets a value that represents font information (name, size, appearance, and so on) for the specified 
    ''' TickLabels object.
    ''' </summary>
    ReadOnly Property Font As IFont

    ''' <summary>
    ''' Gets a value that represents formatting properties for tick labels.
    ''' </summary>
    ReadOnly Property Format As IChartFormat

    ''' <summary>
    ''' Gets the name of the tick-label object.
    ''' </summary>
    ReadOnly Property Name As String

    ''' <summary>
    ''' Gets or sets the number format code for the selection. 
    ''' </summary>
    Property NumberFormat As String

    ''' <summary>
    ''' Gets or sets the vertical orientation of tick-mark labels.
    ''' </summary>
    Property Orientation As xlTickLabelOrientation

#End Region
End Interface
