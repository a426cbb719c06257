' Lists the charts on the active sheet whose stored chart version is above zero and binds them
' through a BindingList and a BindingSource to a grid. It marks the current chart with a
' semi-transparent rectangle laid over it on the sheet, and moves that rectangle whenever the
' binding position changes. The add, edit, remove and rename actions call chart and name helpers
' and then rebuild the list. Add, edit and remove run their workbook changes between
' ExcelStateManager SetToManual and RestoreFromManual. Add and edit also hide the form by setting
' its opacity to zero while the chart dialogs run.
Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel


Friend Class ChartManager
#Region " Structs & objects "
    ''' <summary>
    ''' Chart is a value type, so a Chart read from chartsBindingSource.Current is a copy; the
    ''' rename handler reloads the whole list rather than relying on the copy it changed.
    ''' </summary>
    Private Structure Chart
        Public Property ChartName As String
        Public Property ChartId As String
    End Structure

    ''' <summary>
    ''' Replaced by a new list on every LoadDataGridView call, so the grid always mirrors the sheet
    ''' as read at that moment.
    ''' </summary>
    Private chartsBindingList As BindingList(Of Chart)
#End Region

#Region " Properties  "
    ''' <summary>
    ''' WithEvents keeps the PositionChanged and ListChanged handlers attached when LoadDataGridView
    ''' assigns a new BindingSource, and detaches them from the old one.
    ''' </summary>
    Private WithEvents chartsBindingSource As BindingSource

    ''' <summary>
    ''' Created on the first read of Instance and then reused; IsShowing reads it without creating
    ''' it.
    ''' </summary>
    Private Shared _instance As ChartManager

    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Shared ReadOnly Property IsShowing As Boolean
        Get
            Return _instance IsNot Nothing AndAlso _instance.Visible
        End Get
    End Property

    Friend Shared ReadOnly Property Instance As ChartManager
        Get
            If _instance Is Nothing Then _instance = New ChartManager
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' The single rectangle drawn over the selected chart, reused across selections; Nothing when
    ''' no rectangle exists on the sheet.
    ''' </summary>
    Private Property HighlightShape As IShape = Nothing

#End Region

#Region " Form event handlers "

    Private Sub ChartManager_Load(sender As Object,
                             e As EventArgs) Handles MyBase.Load

        ' Workbook cleanup runs before the list is read, so the grid is built from the sheet as it
        ' stands after cleanup.
        CleanUpHelpers.CleanUpChartWorksheets(ExcelProviders.Application.ActiveWorkbook)
        LoadDataGridView()
    End Sub

    Private Sub LoadDataGridView()
        Dim activeSheet = ExcelProviders.Application.ActiveSheet
        Dim chartIDs As List(Of String) = CleanUpHelpers.GetInsightChartIds(activeSheet)

        chartsBindingSource = New BindingSource()
        chartsBindingList = New BindingList(Of Chart)()

        ' Each chart ID is resolved to its chart object and its name-manager entry to read the
        ' stored chart version.
        For Each ChartID In chartIDs
            Dim chartObject As IChartObject = CleanUpHelpers.GetInsightChart(ChartID, activeSheet)
            Dim uniqueId = NameManager.GetUniqueId(ChartID)
            Dim namemgr = New NameManager(uniqueId, ExcelProviders.Application)
            Dim chartVersion = namemgr.GetChartVersion()

            ' Only charts whose stored version converts to a positive integer are listed; a
            ' version of 0 leaves the chart out of the grid.
            If CInt(chartVersion) > 0 Then
                Dim NewChart As New Chart
                With NewChart
                    .ChartName = chartObject.Name
                    .ChartId = ChartID
                End With
                chartsBindingList.Add(NewChart)
            End If
        Next

        chartsBindingSource.DataSource = chartsBindingList

        ' With column generation off, only the grid's own columns are shown and bound to the Chart
        ' properties.
        DataGridView1.AutoGenerateColumns = False
        DataGridView1.DataSource = chartsBindingSource
        ' Highlights whatever item is current right after binding, normally the first chart.
        HighlightSelectedChart()

    End Sub


#End Region

#Region " DatagridView events "

    ''' <summary>
    ''' Passes True so that screen updating is switched back on once the highlight has moved.
    ''' </summary>
    Private Sub PositionChanged() Handles chartsBindingSource.PositionChanged
        HighlightSelectedChart(True)
    End Sub

    Private Sub BindingSource_ListChanged(sender As Object,
                                          e As System.ComponentModel.ListChangedEventArgs) _
                                          Handles chartsBindingSource.ListChanged

        ' Runs on every change to the bound list, including the reset raised when the DataSource
        ' is assigned, so the buttons follow each reload.
        Dim bs = DirectCast(sender, BindingSource)

        ' Edit and Remove stay disabled while the list is empty, because both act on the current
        ' chart.
        EditButton.Enabled = bs.Count <> 0
        RemoveButton.Enabled = EditButton.Enabled

    End Sub

    ''' <summary>
    ''' Runs from both the Close button and FormClosing; the second run finds HighlightShape already
    ''' Nothing and does nothing.
    ''' </summary>
    Private Sub FormClose()
        If HighlightShape IsNot Nothing Then
            HighlightShape.Delete()
        End If
        HighlightShape = Nothing

    End Sub

    Private Sub ChartManager_FormClosing(sender As Object,
                               e As FormClosingEventArgs) Handles Me.FormClosing

        FormClose()
    End Sub


#Region "Chart Highlighting "
    ''' <summary>
    ''' Makes the rectangle fully transparent (1) instead of deleting it, so ShowHighlightShape can
    ''' bring it back at 0.3 after an edit.
    ''' </summary>
    Private Sub HideHighlightShape()
        If HighlightShape IsNot Nothing Then
            Dim stateManager As New ExcelStateManager
            stateManager.SetToManual()
            HighlightShape.Fill.Transparency = 1
            stateManager.RestoreFromManual()
        End If
    End Sub

    Private Sub ShowHighlightShape()
        If HighlightShape IsNot Nothing Then
            HighlightShape.Fill.Transparency = 0.3
        End If
    End Sub

    ''' <summary>
    ''' The rectangle is added once at the chart's bounds; later calls only resize and move it over
    ''' the newly selected chart.
    ''' </summary>
    Private Function GetHighlightShape(chartObject As IChartObject) As IShape

        If HighlightShape Is Nothing Then
            HighlightShape = ExcelProviders.Application.ActiveSheet.Shapes.AddShape(
                                MsoAutoShapeType.msoShapeRectangle,
                                chartObject.Left, chartObject.Top,
                                chartObject.Width,
                                chartObject.Height)
        Else
            HighlightShape.Height = chartObject.Height
            HighlightShape.Width = chartObject.Width
            HighlightShape.Left = chartObject.Left
            HighlightShape.Top = chartObject.Top
        End If

        Return HighlightShape
    End Function

    Private Sub CreateHighlightShape(chartObject As IChartObject)
        Dim shape As IShape = GetHighlightShape(chartObject)

        shape.Fill.Transparency = 0.3
        ' Fill colour and 0.3 transparency are set every time, so a rectangle hidden earlier
        ' becomes visible again.
        shape.Fill.ForeColor.RGB = RGB(50, 80, 120)
    End Sub

    ''' <summary>
    ''' Any exception during lookup or selection is caught and ignored, so a failed lookup leaves
    ''' the previous highlight where it was.
    ''' </summary>
    Private Sub HighlightSelectedChart(Optional RestoreState As Boolean = False)
        Dim state As New ExcelStateManager

        Try
            ' Read inside the Try: while the list is being bound there may be no current chart yet.
            Dim selectedChart As Chart = DirectCast(chartsBindingSource.Current, Chart)
            Dim chartObject As IChartObject =
                CleanUpHelpers.GetInsightChart(selectedChart.ChartId)
            If chartObject IsNot Nothing Then
                ' Selects the cell one row down and one column right of the chart's top-left cell;
                ' for a chart anchored at B2 that is C3.
                ExcelProviders.Application.Range(
                      chartObject.TopLeftCell.Address(True, True)).Offset(1, 1).Select()
                CreateHighlightShape(chartObject)
            End If
        Catch ex As Exception
        Finally
            ' Screen updating is switched on only when the caller asks for it, even if the lookup
            ' failed.
            If RestoreState Then ExcelProviders.Application.ScreenUpdating = True
        End Try
    End Sub

#End Region
    Private Sub AddButton_Click(sender As Object, e As EventArgs) _
    Handles AddButton.Click

        ' The form is made invisible, not hidden, while the chart dialog runs, and its earlier
        ' opacity is restored in Finally.
        Dim oldOpacity = Opacity
        Opacity = 0
        Dim chartState As New ExcelStateManager
        Try
            ' The old rectangle is deleted, so the LoadDataGridView call that follows creates a
            ' fresh one over the newly current chart.
            If HighlightShape IsNot Nothing Then
                HighlightShape.Delete()
                HighlightShape = Nothing
            End If

            chartState.SetToManual()

            MenuItems.ChartButton_Command()
            LoadDataGridView()

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            Opacity = oldOpacity
            ' After a successful add this acts on the rectangle created by the reload; if that
            ' reload did not run, HighlightShape may still be Nothing and nothing happens.
            ShowHighlightShape()
            chartState.RestoreFromManual()
        End Try

    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object,
                                              e As DataGridViewCellEventArgs) _
                                              Handles DataGridView1.CellDoubleClick
        EditChart()
    End Sub

    Private Sub EditButton_Click(sender As Object,
                                 e As EventArgs) Handles EditButton.Click
        EditChart()
    End Sub

    ''' <summary>
    ''' Shared by the double-click and Edit button handlers; it returns before touching the form or
    ''' workbook when the chart has no unique ID.
    ''' </summary>
    Private Sub EditChart()
        Dim selectedChart As Chart = DirectCast(chartsBindingSource.Current, Chart)
        Dim uniqueId As String = NameManager.GetUniqueId(selectedChart.ChartId)
        If uniqueId Is Nothing Then Exit Sub
        Dim oldOpacity = Opacity
        Opacity = 0
        Dim chartState As New ExcelStateManager
        Try
            ' The rectangle is only made transparent during the edit and is shown again in
            ' Finally.
            HideHighlightShape()
            chartState.SetToManual()

            MenuItems.ChartButton_EditCommand(uniqueId)

        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            Opacity = oldOpacity
            ShowHighlightShape()
            chartState.RestoreFromManual()
        End Try

    End Sub

    Private Sub RemoveButton_Click(sender As Object,
                                   e As EventArgs) Handles RemoveButton.Click

        Dim selectedChart As Object = chartsBindingSource.Current

        If selectedChart Is Nothing Then Exit Sub

        ' Removal is refused while the workbook or sheet blocks chart changes, before the user is
        ' asked to confirm.
        If ChartHelpers.CanInsertChart(ExcelProviders.Application.ActiveWorkbook,
                                           ExcelProviders.Application.ActiveSheet) = False Then

            XDIFMsgBox.ShowMsg("Unable to remove chart(s).  " &
                               "Protection or workbook sharing is currently enabled on this " &
                               "workbook. " &
                               Environment.NewLine &
                               Environment.NewLine &
                               "Variable width charts require the active workbook and " &
                               "sheet are not protected and workbook sharing is not enabled.")

            Exit Sub
        End If


        Dim currentChart As Chart = DirectCast(selectedChart, Chart)
        If MessageBox.Show("Remove the highlighted chart '" & currentChart.ChartName & "'?",
                           AppSettingsHelpers.ProductName,
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub

        Dim uniqueId As String = NameManager.GetUniqueId(currentChart.ChartId)
        If uniqueId Is Nothing Then Exit Sub
        Dim state As New ExcelStateManager
        Try
            state.SetToManual()
            ' Order matters: the rectangle goes first, then the chart object, then its defined
            ' names, and the list is reloaded last so it no longer contains the removed chart.
            If HighlightShape IsNot Nothing Then HighlightShape.Delete()
            HighlightShape = Nothing
            CleanUpHelpers.GetInsightChart(currentChart.ChartId).Delete()
            NameManager.DeleteObjectNames(uniqueId, ExcelProviders.Application)

            LoadDataGridView()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            state.RestoreFromManual()
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object,
                                  e As EventArgs) Handles CloseButton.Click
        FormClose()
        ' Close raises FormClosing, which calls FormClose again after this explicit call.
        Me.Close()
    End Sub


    Private Sub RenameToolStripMenuItem_Click(sender As Object,
                                              e As EventArgs) _
                                              Handles RenameToolStripMenuItem.Click

        Dim currentChart As Chart = DirectCast(chartsBindingSource.Current, Chart)

        Dim newName As String = Integration.ShowInputBox("Rename",
                                             "Enter a new name for this Chart.",
                                             currentChart.ChartName)

        ' A blank entry or an unchanged name leaves both the sheet and the list untouched.
        If Not String.IsNullOrWhiteSpace(newName) AndAlso newName <> currentChart.ChartName Then
            currentChart.ChartName = newName
            ' The new name is written to the chart object on the sheet, and LoadDataGridView then
            ' reads it back into the grid.
            CleanUpHelpers.GetInsightChart(currentChart.ChartId).Name = newName
            LoadDataGridView()
        End If
    End Sub

    Private Sub DataGridView1_CellMouseClick(sender As Object,
                                             e As DataGridViewCellMouseEventArgs) _
                                             Handles DataGridView1.CellMouseClick

        ' Any click moves the binding position first, which raises PositionChanged and moves the
        ' highlight before the context menu appears.
        chartsBindingSource.Position = e.RowIndex

        If e.Button = MouseButtons.Right Then

            ' e.X and e.Y are relative to the clicked cell, so the widths of earlier columns and
            ' the heights of displayed rows up to and including the clicked one are added. For example,
            ' column 0, row 2, 24-pixel rows and e.Y = 5 give y = 5 + 72 = 77.
            Dim x As Integer = e.X

            For i As Integer = 0 To e.ColumnIndex - 1
                x += DataGridView1.Columns(i).Width
            Next

            Dim y As Integer = e.Y

            For i As Integer = DataGridView1.FirstDisplayedScrollingRowIndex To e.RowIndex
                y += DataGridView1.Rows(i).Height
            Next

            NameInfoContextMenuStrip.Show(DataGridView1, x, y)
        End If
    End Sub

#End Region
End Class
