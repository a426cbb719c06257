Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Stand-in for the visualisation add-in (Insight.Visualisation, a separate COM add-in that
    ''' draws the visualisations and is not to be had here).
    ''' The workbook macros a visualisation runs by name (Application.Run / OnTime): they place,
    ''' refresh, select and remove the visualisation's control at its destination cell. The gauge
    ''' renderer (VisualisationControl, on Dundas Gauges) cannot be had, so the control is a plain
    ''' shape captioned with the visualisation's description.
    ''' </summary>
    Public NotInheritable Class VisualisationMacros

        Private Const ShapePrefix As String = "xdifVisualisation_"

        Private Sub New()
        End Sub

        Public Shared Sub InsertVisualisationControl(uniqueId As String)
            Dim application = ExcelProviders.Application
            Dim destination = NameManager.GetDestinationRange(uniqueId, application)
            If destination Is Nothing Then Return
            DeleteVisualisationControl(uniqueId)
            Dim cell = destination.Cells(1, 1)
            Dim control = destination.Worksheet.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, CSng(cell.Left), CSng(cell.Top), 144, 96)
            control.Name = ShapePrefix & uniqueId
            UpdateVisualisationControl(uniqueId)
        End Sub

        Public Shared Sub UpdateVisualisationControl(uniqueId As String)
            Dim control = FindControl(uniqueId)
            If control Is Nothing Then Return
            Dim visualisation = New DataVisualisation(uniqueId, ExcelProviders.Application).Visualisation
            control.TextFrame.Characters().Text = If(visualisation?.Description, String.Empty)
        End Sub

        Public Shared Sub SelectVisualisationControl(uniqueId As String)
            FindControl(uniqueId)?.Select()
        End Sub

        Public Shared Sub DeleteVisualisationControl(uniqueId As String)
            FindControl(uniqueId)?.Delete()
        End Sub

        Private Shared Function FindControl(uniqueId As String) As IShape
            Dim destination = NameManager.GetDestinationRange(uniqueId, ExcelProviders.Application)
            If destination Is Nothing Then Return Nothing
            Return destination.Worksheet.Shapes.FirstOrDefault(Function(shape) shape.Name = ShapePrefix & uniqueId)
        End Function

    End Class

End Namespace
