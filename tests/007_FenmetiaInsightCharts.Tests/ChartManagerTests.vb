''' <summary>
''' The chart manager, which the chart command opens on a sheet that holds charts: it lists them,
''' renames, edits and removes them.
''' </summary>
<Collection("Charts")>
Public Class ChartManagerTests

    Private ReadOnly _sheet As IWorksheet

    ''' <summary>
    ''' Each test gets a new workbook holding one chart made by the chart command. WhenOpen is set
    ''' up before the command because the dialog is modal and is answered from a timer while the
    ''' command waits.
    ''' </summary>
    Public Sub New()
        Dim app = TestSetup.Application
        app.Workbooks.Add()
        _sheet = app.ActiveSheet
        ' Three items with quantities 40, 40, 20 and costs 9, 3, 6; E1 and E2 hold the two titles
        ' the edit test switches between.
        _sheet.Range("A1:A3").Value = New Object(,) {{"Pit 1"}, {"Pit 2"}, {"Pit 3"}}
        _sheet.Range("B1:B3").Value = New Object(,) {{40}, {40}, {20}}
        _sheet.Range("C1:C3").Value = New Object(,) {{9}, {3}, {6}}
        _sheet.Range("E1").Value = "Costs"
        _sheet.Range("E2").Value = "Costs 2021"
        TestSetup.WhenOpen(Of CreateChart)(Sub(dialog)
                                                dialog.ChartTitleTextBox.Text = "E1"
                                                dialog.ItemRangeTextBox.Text = "$A$1:$A$3"
                                                dialog.QuantityRangeTextBox.Text = "$B$1:$B$3"
                                                ' A series row gives its number, cost range, colour
                                                ' as an integer and series name.
                                                dialog.DataGridView1.Rows.Add("1", "$C$1:$C$3", CStr(RGB(0, 0, 200)), "Cost")
                                                ' Sort index 1 here; the edit test sets 0 and then
                                                ' finds Pit 2 (cost 3) first.
                                                dialog.SortComboBox.SelectedIndex = 1
                                                dialog.CreateButton.PerformClick()
                                            End Sub)
        MenuItems.ChartButton_Command()
        ' Any message box shown, such as a validation message or a failed answer, fails the setup
        ' here.
        Assert.Empty(TestSetup.Messages())
    End Sub

    Private Function ChartObjects() As List(Of IChartObject)
        ' The charts are found through the ids CleanUpHelpers reads from the sheet, so only charts
        ' the add-in made are counted.
        Return CleanUpHelpers.GetInsightChartIds(_sheet).Select(Function(id) CleanUpHelpers.GetInsightChart(id, _sheet)).ToList()
    End Function

    ''' <summary>Opens the manager through the chart command and works in it.</summary>
    Private Sub InManager(work As Action(Of ChartManager))
        ' The manager is closed after the work so that ChartButton_Command can return.
        TestSetup.WhenOpen(Of ChartManager)(Sub(manager)
                                                 work(manager)
                                                 manager.CloseButton.PerformClick()
                                             End Sub)
        MenuItems.ChartButton_Command()
    End Sub

    <Fact>
    Public Sub Manager_ListsTheChart_AndRenamesIt()
        Dim original = ChartObjects().Single().Name
        Dim listed As New List(Of String)
        InManager(Sub(manager)
                      ' The first grid column holds the chart's name and must match the chart
                      ' object's Name.
                      listed.AddRange(manager.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
                      ' The rename box is found by its title and accepted with its AcceptButton;
                      ' it is set up before the menu click because it opens modally from that
                      ' click.
                      TestSetup.WhenOpen("Rename", Sub(box)
                                                      box.Controls.OfType(Of TextBox)().First().Text = "Unit costs"
                                                      box.AcceptButton.PerformClick()
                                                  End Sub)
                      manager.RenameToolStripMenuItem.PerformClick()
                  End Sub)

        Assert.Equal({original}, listed)
        Assert.Equal("Unit costs", ChartObjects().Single().Name)
    End Sub

    <Fact>
    Public Sub Manager_EditsTheChart_AndRebuildsItWithTheNewSettings()
        InManager(Sub(manager)
                      TestSetup.WhenOpen(Of CreateChart)(Sub(dialog)
                                                              dialog.ChartTitleTextBox.Text = "E2"
                                                              dialog.SortComboBox.SelectedIndex = 0
                                                              dialog.CreateButton.PerformClick()
                                                          End Sub)
                      ' Edit reopens CreateChart, which the inner WhenOpen answers; the chart is
                      ' rebuilt and is still the only one on the sheet.
                      manager.EditButton.PerformClick()
                  End Sub)

        Dim chart = ChartObjects().Single().Chart
        Assert.Equal("Costs 2021", chart.ChartTitle.Text)
        ' Ascending now: Pit 2 (3) comes first.
        Dim heights As Array = chart.SeriesCollection(Nothing)("Cost").Values
        Assert.Equal(3.0, CDbl(heights.GetValue(0)))
    End Sub

    <Fact>
    Public Sub Manager_RemovesTheChart_AndItsNames()
        InManager(Sub(manager)
                      ' The confirmation box has the product name as its title; Press clicks the
                      ' button whose text starts with "Yes".
                      TestSetup.WhenOpen(AppSettingsHelpers.ProductName, Sub(box) TestSetup.Press(box, "Yes"))
                      manager.RemoveButton.PerformClick()
                  End Sub)

        Assert.Empty(_sheet.ChartObjects())
        ' Removal must also delete the sheet names that held the chart's settings, which contain
        ' "_Chart".
        Assert.DoesNotContain(_sheet.Names.Cast(Of IName)(), Function(n) n.Name.Contains("_Chart"))
    End Sub

End Class
