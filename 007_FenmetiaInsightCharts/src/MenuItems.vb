Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration

''' <summary>
''' The chart commands. ChartButton_Command is the hidden macro the add-in's chart button runs by
''' name (MenuItems.ChartButton_Click); ChartManager runs both commands for its Add and Edit
''' buttons.
''' </summary>
Public NotInheritable Class MenuItems

    ''' <summary>
    ''' Opens the chart manager when the active sheet already holds charts, so they can be listed
    ''' and edited. Otherwise, and when it is the chart manager that asks, asks for a new chart and
    ''' builds it on the active sheet.
    ''' </summary>
    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function ChartButton_Command() As Object
        Try
            SharedCallbacks.CheckExcelIsReady()
            If Not ChartManager.IsShowing AndAlso CleanUpHelpers.GetInsightChartIds(ExcelProviders.Application.ActiveSheet).Count > 0 Then
                ChartManager.Instance.ShowDialog(ExcelProviders.Application.NativeWindow)
                Return Nothing
            End If

            If Not CanInsertChart() Then Return Nothing
            Using dialog As New CreateChart(ExcelProviders.Application)
                If dialog.ShowDialog(ExcelProviders.Application.NativeWindow) = DialogResult.OK Then
                    ' The dialog saved the chart's settings as names on the active sheet; the chart
                    ' is built from them.
                    CurveChart.BuildCurveChart(New DataChart(dialog.UniqueId, ExcelProviders.Application))
                End If
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the chart with this id in the chart dialog and rebuilds it with what is saved there.
    ''' </summary>
    Public Shared Sub ChartButton_EditCommand(uniqueId As String)
        If Not CanInsertChart() Then Return
        Using dialog As New CreateChart(ExcelProviders.Application, New DataChart(uniqueId, ExcelProviders.Application))
            If dialog.ShowDialog(ExcelProviders.Application.NativeWindow) = DialogResult.OK Then
                CurveChart.BuildCurveChart(New DataChart(uniqueId, ExcelProviders.Application), True)
            End If
        End Using
    End Sub

    Private Shared Function CanInsertChart() As Boolean
        If ChartHelpers.CanInsertChart(ExcelProviders.Application.ActiveWorkbook, ExcelProviders.Application.ActiveSheet) Then Return True
        XDIFMsgBox.ShowMsg("Unable to insert a chart.  Protection or workbook sharing is currently enabled on this workbook. " &
                           Environment.NewLine & Environment.NewLine &
                           "Variable width charts require the active workbook and sheet are not protected and workbook sharing is not enabled.")
        Return False
    End Function

End Class
