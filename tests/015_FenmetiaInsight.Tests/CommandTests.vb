Imports Microsoft.Win32
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The commands' own rules: the rows automation runs, Excel's list of disabled add-ins, and the
''' model file Build Model writes.
''' </summary>
<Collection("AddIn")>
Public Class CommandTests

    <Fact>
    Public Sub Automation_rows_repeat_a_blank_name_or_address_and_end_at_the_first_empty_row()
        AddIn.StartExcel()
        ' Worksheets is indexed from 0 through this interface, so this is the new workbook's first
        ' sheet.
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        ' The header goes on FirstDataRow and the data rows follow directly below it.
        Dim header = AutomationSheetHelper.FirstDataRow
        sheet.Cells(header, 1).Value = "Cell 1"
        sheet.Cells(header, 2).Value = "Workbook Name"
        sheet.Cells(header, 3).Value = "Email Address"
        sheet.Cells(header + 1, 1).Value = "North"
        ' "{1}" is a token that ReplaceTokens fills from the row, as the final assertion traces.
        sheet.Cells(header + 1, 2).Value = "North {1}"
        sheet.Cells(header + 1, 3).Value = "a@example.com"
        sheet.Cells(header + 2, 1).Value = "South"
        ' Row header+3 is left empty, so reading stops there and "after the gap" is never read.
        sheet.Cells(header + 4, 1).Value = "after the gap"

        Dim rows = PerformAutomation.ReadRows(sheet, 1)

        ' Only North and South are read, which gives a count of 2.
        Assert.Equal(2, rows.Count)
        Assert.Equal("South", rows(1).Values(0))
        Assert.Equal("a@example.com", rows(1).EmailAddress)
        ' Worked example: the repeated name "North {1}" with South's first value, "South", becomes
        ' "North South".
        Assert.Equal("North South", PerformAutomation.ReplaceTokens(rows(1).WorkbookName, rows(1)))
    End Sub

    <Fact>
    Public Sub An_add_in_Excel_disabled_is_found_and_enabled_again()
        ' This picks the version entry numbered 16, and First throws if the collection has none.
        Dim version = ExcelVersionCollection.Instance.First(Function(v) v.VersionNumber = 16)
        ' Excel keeps its disabled items under the version's key in the current user's hive.
        Dim keyPath = version.ExcelKeyPath & "\Resiliency\DisabledItems"
        Using key = Registry.CurrentUser.CreateSubKey(keyPath)
            ' The add-in's path is stored as UTF-16 bytes in a binary value, and the manager is
            ' expected to find "InsightTests" within it.
            key.SetValue("1A2B", Text.Encoding.Unicode.GetBytes("C:\AddIns\InsightTests.xll"), RegistryValueKind.Binary)
        End Using
        Dim manager As New ExcelRegistryManager(version)

        Assert.True(manager.IsAddinDisabled("InsightTests"))
        ' After removal the same lookup must report the add-in as no longer disabled.
        manager.RemoveFromDisabledAddins("InsightTests")
        Assert.False(manager.IsAddinDisabled("InsightTests"))
    End Sub

End Class

''' <summary>
''' Define Suppression (the ribbon's DefineSuppressionButton): the ZeroSuppression view, opened
''' beside the sheet, saves the suppression range as the sheet's name.
''' </summary>
<Collection("AddIn")>
Public Class SuppressionTests

    <Fact>
    Public Sub Define_suppression_saves_the_range_on_the_sheet()
        AddIn.StartExcel()
        AddIn.StartBackgroundUI()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Select()

        Dim form As InsightForm(Of ZeroSuppression)
        ' The guard watches every form other than the suppression view, so an empty Closed list
        ' shows that no message box or error form came up.
        Using guard As New DialogGuard(Function(f) Not TypeOf f Is InsightForm(Of ZeroSuppression))
            MenuItems.DefineSuppression_Command()
            ' Single also checks that exactly one suppression view is open.
            form = Application.OpenForms.OfType(Of InsightForm(Of ZeroSuppression))().Single()
            form.ChildControl.ZeroSuppressionTextBox.Text = "$A$1:$B$3"
            ' OK must save the range and hide the view, as the assertions after the guard check.
            form.ChildControl.OKButton.PerformClick()

            Assert.Empty(guard.Closed)
        End Using
        ' The closed pane handed the message boxes to the background UI thread; the other tests
        ' show theirs on this one, as the pane does while it is open.
        XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread

        Assert.False(form.Visible)
        ' The arguments ask for an absolute A1 address without an external prefix, so it compares
        ' directly with the text typed, "$A$1:$B$3".
        Assert.Equal("$A$1:$B$3", NameManager.GetZeroSuppresion(ExcelProviders.Application).Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
    End Sub

    <Fact>
    Public Sub The_saved_range_stays_on_its_sheet_when_another_sheet_is_active_at_OK()
        AddIn.StartExcel()
        AddIn.StartBackgroundUI()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        Dim other As IWorksheet = book.Worksheets.Add()
        sheet.Activate()
        ' A sheet-level name "REP7CR" is defined over A1:B3 before the view opens.
        sheet.Names.Add("REP7CR", sheet.Range("A1:B3"))
        sheet.Range("A1").Select()

        Using guard As New DialogGuard(Function(f) Not TypeOf f Is InsightForm(Of ZeroSuppression))
            MenuItems.DefineSuppression_Command()
            Dim form = Application.OpenForms.OfType(Of InsightForm(Of ZeroSuppression))().Single()
            ' The other sheet becomes active after the view opens but before OK, so the saved
            ' range must stay with the sheet the view was opened beside.
            other.Activate()
            form.ChildControl.OKButton.PerformClick()
            Assert.Empty(guard.Closed)
        End Using
        XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread

        ' The range is looked up through the original sheet, and its worksheet must still be that
        ' sheet.
        Assert.Equal(sheet.Name, NameManager.GetZeroSuppresion(sheet).Worksheet.Name)
    End Sub

End Class

''' <summary>
''' Build Model (the ribbon's BuildModelButton) writes the tables the user picked as a data model.
''' </summary>
<Collection("AddIn")>
Public Class BuildModelTests

    ''' <summary>
    ''' The provider file holds one model, "Sales", with two tables. Only customers lists columns
    ''' (customer_id and name), and orders has none.
    ''' </summary>
    Private Const ProvidersWithModelXml As String = "<RootInfo>
  <DataProviders>
    <DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql"" ParameterPrefix=""@"">
      <Models>
        <Model Name=""Sales"" DefaultSchema=""public"">
          <DataTables>
            <DataTable Name=""customers"" Schema=""public"" TableName=""customers"">
              <DataColumns>
                <DataColumn Name=""customer_id"" DataType=""Number"" />
                <DataColumn Name=""name"" DataType=""String"" />
              </DataColumns>
            </DataTable>
            <DataTable Name=""orders"" Schema=""public"" TableName=""orders"" />
          </DataTables>
        </Model>
      </Models>
    </DataProvider>
  </DataProviders>
</RootInfo>"

    <Fact>
    Public Sub The_chosen_tables_are_written_as_a_model_the_configuration_reads()
        AddIn.StartExcel()
        AddIn.WriteConfiguration()
        ' The provider file is replaced, then the configuration is reset and the connections
        ' reloaded so they pick up this model.
        File.WriteAllText(RegistryManager.ProviderFile, ProvidersWithModelXml)
        ConfigurationManager.Reset()
        ConnectionManager.LoadFromConfigurationManager()
        ' Single requires exactly one configured connection, and DBTables is indexed by table
        ' name.
        Dim customers = ConnectionManager.Connections.Single().GetDBModel().DBTables("customers")
        ' The model file is written in the same folder as the configuration file.
        Dim output = Path.Combine(Path.GetDirectoryName(RegistryManager.ConfigurationFile), "Built.xdfx")

        ' Only the customers table is passed, so the written model must hold just that one table.
        BuildModelController.WriteModel(New BuildModelEventArgs({customers}, output, "Built", False))

        ' The output is read back with the same reader the configuration files use.
        Dim written As New ConfigurationFile(output, False)
        written.Load()
        Dim model = written.RootInfo.DBModels.Single()
        Assert.Equal("Built", model.Name)
        Assert.Equal("customers", model.DBTableInfos.Single().Name)
        ' Both columns come through in their listed order, customer_id then name.
        Assert.Equal({"customer_id", "name"}, model.DBTableInfos.Single().DBColumnInfos.Select(Function(c) c.Name))
    End Sub

End Class

''' <summary>
''' View Events (the ribbon's ViewErrorsButton) lists the events the add-in logged.
''' </summary>
<Collection("AddIn")>
Public Class EventViewerTests

    <Fact>
    Public Sub The_logged_events_are_listed()
        AddIn.StartExcel()
        ' The event is added straight into the add-in's history before the view is opened.
        InsightAddIn.ExceptionHistoryViewModel.AddEvent(New SmartViewEvent(New InsightException("The query failed.")))

        Call New InsightRibbon().ViewErrorsButton_Action(Nothing)
        Dim form = Application.OpenForms.OfType(Of InsightForm(Of ExceptionsView))().Single()
        Try
            ' Each grid row is bound to a SmartViewEvent, so the messages are read from the bound
            ' items.
            Dim messages = form.ChildControl.ExceptionsDataGridView.Rows.Cast(Of DataGridViewRow)().
                Select(Function(row) DirectCast(row.DataBoundItem, SmartViewEvent).Message)
            Assert.Contains("The query failed.", messages)
        Finally
            ' The view is closed in Finally so that a later Single over the open forms does not
            ' find a second one.
            form.ChildControl.CancelButton.PerformClick()
        End Try
        Assert.False(form.Visible)
    End Sub

    <Fact>
    Public Sub A_full_log_drops_a_repeated_event_and_keeps_the_others()
        ' The view model is used on its own, and no Excel is needed.
        Dim log As New EventsViewModel()
        log.AddEvent(New SmartViewEvent("Repeated", "Verbose"))
        log.AddEvent(New SmartViewEvent("Repeated", "Verbose"))
        ' Worked numbers: two "Repeated" events plus events 3 through MaxEventsToLog offer
        ' MaxEventsToLog events in all, and dropping the repeat leaves MaxEventsToLog - 1.
        For i = 3 To AppSettingshelpers.MaxEventsToLog
            log.AddEvent(New SmartViewEvent("Event " & i, "Verbose"))
        Next

        Assert.Single(log.Events, Function(e) e.Message = "Repeated")
        Assert.Equal(AppSettingshelpers.MaxEventsToLog - 1, log.Events.Count())
    End Sub

End Class
