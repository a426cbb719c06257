''' <summary>
''' Cost-curve charts: made from ranges of a sheet with the chart command, then listed, renamed,
''' edited and removed in the chart manager.
''' </summary>
<Collection("Charts")>
Public Class ChartTests

    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        Dim app = TestSetup.Application
        app.Workbooks.Add()
        _sheet = app.ActiveSheet
        _sheet.Range("A1:A4").Value = New Object(,) {{"Mine A"}, {"Mine B"}, {"Mine C"}, {"Mine D"}}
        _sheet.Range("B1:B4").Value = New Object(,) {{30}, {50}, {20}, {10}}
        _sheet.Range("C1:C4").Value = New Object(,) {{12}, {8}, {15}, {5}}
        _sheet.Range("E1").Value = "Cash cost"
    End Sub

    ''' <summary>Fills the chart dialog as a user would and presses Create.</summary>
    Private Shared Sub FillAndCreate(dialog As CreateChart, Optional costs As String = "$C$1:$C$4", Optional seriesName As String = "Cost")
        dialog.ChartTitleTextBox.Text = "E1"
        dialog.ItemRangeTextBox.Text = "$A$1:$A$4"
        dialog.QuantityRangeTextBox.Text = "$B$1:$B$4"
        dialog.DataGridView1.Rows.Add("1", costs, CStr(RGB(200, 0, 0)), seriesName)
        dialog.SortComboBox.SelectedIndex = 0
        dialog.CreateButton.PerformClick()
    End Sub

    Private Function InsightChart() As IChart
        Return CleanUpHelpers.GetInsightChart(CleanUpHelpers.GetInsightChartIds(_sheet).Single(), _sheet).Chart
    End Function

    <Fact>
    Public Sub ChartCommand_BuildsTheCurveFromTheRanges_InAscendingOrder()
        TestSetup.WhenOpen(Of CreateChart)(Sub(dialog) FillAndCreate(dialog))

        MenuItems.ChartButton_Command()

        Dim chart = InsightChart()
        Assert.Equal("Cash cost", chart.ChartTitle.Text)
        Dim cost = chart.SeriesCollection(Nothing)("Cost")
        ' Each item is a step two points wide, cheapest first: D 5, B 8, A 12, C 15.
        Dim heights As Array = cost.Values
        Assert.Equal({5.0, 5.0, 8.0, 8.0, 12.0, 12.0, 15.0, 15.0}, heights.Cast(Of Object).Take(8).Select(Function(v) CDbl(v)))
        ' Widths are the quantities scaled to 10000: D 10 of 110 ends at 909.09.
        Dim widths As Array = cost.XValues
        Assert.Equal(909.09, CDbl(widths.GetValue(1)), 2)
    End Sub

    ''' <summary>A series name given as a cell (as the Add Series dialog's picker gives it) is taken from the cell.</summary>
    <Fact>
    Public Sub ChartCommand_WithTheSeriesNameInACell_NamesTheSeriesFromTheCell()
        _sheet.Range("D1").Value = "Unit cost"
        TestSetup.WhenOpen(Of CreateChart)(Sub(dialog)
                                                FillAndCreate(dialog, seriesName:="$D$1")
                                                If dialog.Visible Then dialog.CancelFormButton.PerformClick()
                                            End Sub)

        MenuItems.ChartButton_Command()

        Assert.Empty(TestSetup.Messages())
        Assert.Equal("Unit cost", InsightChart().SeriesCollection(Nothing)("Unit cost").Name)
    End Sub

    ''' <summary>A quantity of 2000 is a number like any other, not an error value.</summary>
    <Fact>
    Public Sub ChartCommand_WithAQuantityOf2000_BuildsTheChart()
        _sheet.Range("B2").Value = 2000
        TestSetup.WhenOpen(Of CreateChart)(Sub(dialog)
                                                FillAndCreate(dialog)
                                                If dialog.Visible Then dialog.CancelFormButton.PerformClick()
                                            End Sub)

        MenuItems.ChartButton_Command()

        Assert.Empty(TestSetup.Messages())
        Assert.Single(_sheet.ChartObjects())
    End Sub

    <Fact>
    Public Sub ChartCommand_WithRangesOfDifferentSizes_KeepsTheDialogOpen_AndBuildsNothing()
        Dim stillOpen As Boolean
        TestSetup.WhenOpen(Of CreateChart)(Sub(dialog)
                                                FillAndCreate(dialog, "$C$1:$C$3")
                                                stillOpen = dialog.Visible
                                                dialog.CancelFormButton.PerformClick()
                                            End Sub)

        MenuItems.ChartButton_Command()

        Assert.True(stillOpen)
        Assert.Contains(TestSetup.Messages(), Function(m) m.Contains("Please ensure all ranges are the same size."))
        Assert.Empty(_sheet.ChartObjects())
    End Sub

End Class
