Imports ExcelDna.Integration
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' What is done to a list or table once it is in the sheet, as the ribbon and menus run it:
''' refreshed (the object, the selected sheets, the workbook, the selected cells), its parameters,
''' columns and options edited, reset, deleted, managed and migrated from the object manager; a
''' refresh cancelled and the cache cleared; a function cell drilled into and two compared.
''' </summary>
<Collection("AddIn")>
Public Class ListManageTests

    ''' <summary>
    ''' Configuration for the lists file: one list, Customers, on connection 1, with one parameter,
    ''' Region, whose default is North. Later tests rewrite it with String.Replace, so the
    ''' substrings "FROM customers" and the Name/DisplayName attribute pair must keep their exact
    ''' text, or those replacements silently do nothing.
    ''' </summary>
    Private Const ListsXml As String = "<RootInfo><Lists>" &
        "<List Name=""Customers"" DisplayName=""Customers"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></Query>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters></List>" &
        "</Lists></RootInfo>"

    ''' <summary>
    ''' The first worksheet of a new workbook. xUnit builds a fresh instance of the class for every
    ''' test, so each test starts on its own sheet with B2 selected.
    ''' </summary>
    Private ReadOnly _sheet As IWorksheet
    ''' <summary>
    ''' Kept so that tests can overwrite the lists file and reload it, as the constructor does.
    ''' </summary>
    Private ReadOnly _listsFile As String

    ''' <summary>
    ''' The order matters here. The lists file must be in place before ConfigurationManager.Load.
    ''' The managers are reset after the load, so ListManager.Lists("Customers") resolves.
    ''' Credentials are set on connection 1 after the reset. Tests that rewrite the file repeat the
    ''' same load, reset and credential steps.
    ''' </summary>
    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim con = AddIn.WriteConfiguration()
        ' The lists file goes in a Config folder next to the configuration file that
        ' WriteConfiguration returns.
        _listsFile = Path.Combine(Path.GetDirectoryName(con), "Config", "Lists.list")
        File.WriteAllText(_listsFile, ListsXml)
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()
        ' The password is passed through Encryption.EncryptString rather than as plain text.
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        ' Tests that act on the active cell start from B2, the anchor where InsertList places the
        ' header.
        _sheet.Range("B2").Select()
    End Sub

    ''' <summary>The Customers list of the North region, inserted at B2 through the arguments dialog.</summary>
    Private Sub InsertList()
        ' Inserting the list opens the arguments dialog, and PressOK fills in Region = North. The
        ' assert confirms the first data row under the header at B2 before any test goes on.
        ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))
        AddIn.PressOK("North")
        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    ''' <summary>What the user does, answering every box but the arguments dialog; no error box shows.</summary>
    Private Shared Sub AsTheUserWithNoErrorBox(userAction As Action)
        ' The guard stays open around the whole action, so every dialog raised inside it is
        ' answered. Its Closed collection holds the titles of the forms it handled.
        Using user = ListManageTests.User()
            userAction()
            ' Any handled form whose title starts with XDIFMsgBox counts as an error box and fails
            ' the test.
            Assert.DoesNotContain(user.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
    End Sub

    ''' <summary>The user: answers OK or Yes to every question (the arguments dialog is the test's to fill in).</summary>
    Private Shared Function User() As DialogGuard
        ' The filter lets ArgumentsDialog through untouched, so AddIn.PressOK can enter the
        ' parameter value itself. Every other form gets the action below.
        Return New DialogGuard(Function(f) Not TypeOf f Is ArgumentsDialog,
                               Sub(f)
                                   ' Only the form's controls and their direct children are
                                   ' searched, one level deep. A button nested deeper is not
                                   ' found, and the form is then just closed.
                                   Dim controls = f.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(c.Controls.Cast(Of Control)()))
                                   ' Ampersands are stripped so that mnemonic captions such as
                                   ' "&Yes" still match. The first OK or Yes button in control
                                   ' order is the one clicked.
                                   Dim ok = controls.OfType(Of Button)().FirstOrDefault(Function(b) {"OK", "Yes"}.Contains(b.Text.Replace("&", "")))
                                   If ok Is Nothing Then f.Close() Else ok.PerformClick()
                               End Sub)
    End Function

    <Fact>
    Public Sub Refresh_object_writes_the_query_rows_again()
        InsertList()
        ' Overwriting a data cell gives the refresh something to undo. With B3 selected,
        ' XDIFRefreshObject targets the list that holds the active cell.
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()

        ' Only XDIFMsgBox forms are caught, so an empty Closed means no message box appeared
        ' during the refresh.
        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            MenuItems.XDIFRefreshObject()
            Assert.Empty(guard.Closed)
        End Using

        ' The header stays in B2 and both North rows return in the order set by ORDER BY name.
        Assert.Equal({"name", "Alpha Ltd", "Gamma Inc"}, {_sheet.Range("B2").Value, _sheet.Range("B3").Value, _sheet.Range("B4").Value})
    End Sub

    <Fact>
    Public Sub The_right_click_menu_of_a_list_refreshes_it()
        InsertList()
        ' A real Excel instance is started so that its Cell command bar exists. The macro is
        ' registered under the name that the menu entry's OnAction uses, so Execute runs
        ' MenuItems.XDIFRefreshObject.
        Dim excel = AddIn.StartExcel()
        excel.RegisterMacro("XDIFRefreshObject", New Func(Of Object)(AddressOf MenuItems.XDIFRefreshObject))
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()
        Dim all As Func(Of Excel.CommandBarControls, IEnumerable(Of Excel.CommandBarControl)) = Nothing
        ' The variable is declared as Nothing first so the lambda can call itself. A control with
        ' no child collection is yielded alone; otherwise it is yielded followed by all its
        ' descendants. This way entries inside pop-up submenus are found too.
        all = Function(controls) controls.Cast(Of Excel.CommandBarControl)().SelectMany(Function(c) If(c.Controls Is Nothing, {c}, {c}.Concat(all(c.Controls))))

        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            ' Closed is checked before and after Execute. That separates a box raised while the
            ' context menu is built from one raised by the refresh itself.
            excel.RightClick(excel.ActiveSheet.Range("B3"))
            Dim refresh = all(excel.CommandBars("Cell").Controls).FirstOrDefault(Function(c) c.OnAction = "XDIFRefreshObject")
            Assert.Empty(guard.Closed)
            refresh.Execute()
            Assert.Empty(guard.Closed)
        End Using

        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub The_selected_sheets_the_workbook_and_the_selected_cells_refresh_an_automatic_list_once_confirmed()
        InsertList()
        Using user = ListManageTests.User()
            ' Left to manual refresh (a list's default), the list keeps what was typed into it.
            _sheet.Range("B3").Value = "changed"
            ' With refresh left at its default, manual, this command leaves the typed value in
            ' place. That is the baseline that the ribbon presses below are compared against.
            MenuItems.XDIFRefreshActiveWorksheet(True)
            Assert.Equal("changed", _sheet.Range("B3").Value)
        End Using

        ' The list's options set to Automatic refresh in the options dialog.
        _sheet.Range("B3").Select()
        ' There is no filter, so every form shown gets this action. It expects exactly one
        ' PropertyGrid holding ArgumentsDialogOptions on the form, and exactly one OK button one
        ' level down. Otherwise Single throws.
        Using options As New DialogGuard(act:=Sub(f)
                                                   Dim grid = f.Controls.OfType(Of PropertyGrid)().Single()
                                                   CType(grid.SelectedObject, ArgumentsDialogOptions).RefreshMode = RefreshUpdateMode.Automatic
                                                   f.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.OfType(Of Button)()).Single(Function(b) b.Text = "OK").PerformClick()
                                               End Sub)
            MenuItems.XDIFMenuEditOptionsActiveList()
            ' The options dialog is the only form shown, and its title names the list's object
            ' type.
            Assert.Equal({": HeaderRowList Options"}, options.Closed)
        End Using

        AsTheUserWithNoErrorBox(Sub()
            ' The ribbon's buttons (their macros run as Excel runs queued macros).
            Dim ribbon As New InsightRibbon()
            ' B3 is overwritten before each press, so each of the three buttons is shown to
            ' refresh the list on its own account.
            For Each press As Action In {Sub() ribbon.RefreshWorksheetButton_Action(Nothing), Sub() ribbon.RefreshWorkbookButton_Action(Nothing), Sub() ribbon.RefreshRangeButton_Action(Nothing)}
                _sheet.Range("B3").Value = "changed"
                press()
                ' The button actions only queue their macros. RunQueued runs them before B3 is
                ' checked.
                AddIn.RunQueued(Threading.Tasks.Task.FromResult(0))
                Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
            Next
        End Sub)
    End Sub

    <Fact>
    Public Sub Editing_the_parameters_rewrites_the_list_with_the_rows_of_the_new_value()
        InsertList()
        _sheet.Range("B3").Select()

        AsTheUserWithNoErrorBox(Sub()
            MenuItems.XDIFMenuEditActiveList()
            ' East has a single customer.
            AddIn.PressOK("East")
        End Sub)

        ' B4 being empty shows that the list shrank from two rows to one, rather than only B3
        ' being overwritten.
        Assert.Equal({"Delta LLC", Nothing}, {_sheet.Range("B3").Value, _sheet.Range("B4").Value})
        ' The balance column sits beside the name column, in C.
        Assert.Equal(87.25, CDbl(_sheet.Range("C3").Value))

        Using user = ListManageTests.User()
            MenuItems.XDIFMenuEditActiveList()
            ' Switching back to North makes the list grow to two rows again, while B5 stays empty.
            AddIn.PressOK("North")
        End Using
        Assert.Equal({"Alpha Ltd", "Gamma Inc", Nothing}, {_sheet.Range("B3").Value, _sheet.Range("B4").Value, _sheet.Range("B5").Value})
    End Sub

    <Fact>
    Public Sub A_horizontal_list_refreshes_and_takes_the_columns_of_a_new_parameter_value()
        ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.HorizontalList))
        AddIn.PressOK("North")
        ' In the horizontal layout the header is at B2 and the rows run across the columns: C2,
        ' then D2.
        Assert.Equal({"name", "Alpha Ltd", "Gamma Inc"}, {_sheet.Range("B2").Value, _sheet.Range("C2").Value, _sheet.Range("D2").Value})
        _sheet.Range("C2").Value = "changed"
        _sheet.Range("C2").Select()

        Using user = ListManageTests.User()
            MenuItems.XDIFRefreshObject()
            Assert.Equal("Alpha Ltd", _sheet.Range("C2").Value)

            MenuItems.XDIFMenuEditActiveList()
            AddIn.PressOK("East")
            Assert.DoesNotContain(user.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
        ' After the switch to East, D2 is cleared and the one customer's balance lands in C3,
        ' under its name in C2.
        Assert.Equal({"Delta LLC", Nothing}, {_sheet.Range("C2").Value, _sheet.Range("D2").Value})
        Assert.Equal(87.25, CDbl(_sheet.Range("C3").Value))
    End Sub

    <Fact>
    Public Sub A_table_and_a_pop_up_list_of_the_shipped_configuration_refresh()
        AddIn.ActivateBehindTheLicenceCheck()
        ' CustomerBalances comes from the shipped configuration rather than the Lists.list written
        ' by the constructor. Its first customer name is read from C3.
        ListAndTableFunctions.InsertTable(New DataTable(_sheet.Range("B2"), TableManager.Tables("CustomerBalances")), True)
        AddIn.PressOK("North")
        Assert.Equal("Alpha Ltd", _sheet.Range("C3").Value)
        _sheet.Range("F2").Select()
        ListAndTableFunctions.InsertValidationList("Regions")
        ' InsertValidationList may or may not raise an arguments dialog. It is confirmed with no
        ' value only when one is open.
        If Application.OpenForms.OfType(Of ArgumentsDialog)().Any() Then AddIn.PressOK(Nothing)
        Assert.True(RangeHelpers.IsValidationList(_sheet.Range("F2")))

        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            _sheet.Range("C3").Value = "changed"
            _sheet.Range("C3").Select()
            MenuItems.XDIFRefreshObject()
            Assert.Equal("Alpha Ltd", _sheet.Range("C3").Value)

            _sheet.Range("F2").Select()
            ' Refreshing through the pop-up list's cell goes through the same command. That
            ' refresh must raise no box and must keep the cell's validation list.
            MenuItems.XDIFRefreshObject()
            Assert.Empty(guard.Closed)
        End Using
        Assert.True(RangeHelpers.IsValidationList(_sheet.Range("F2")))
    End Sub

    <Fact>
    Public Sub Editing_a_table_s_parameters_rewrites_it_with_the_records_of_the_new_value()
        AddIn.ActivateBehindTheLicenceCheck()
        ListAndTableFunctions.InsertTable(New DataTable(_sheet.Range("B2"), TableManager.Tables("CustomerBalances")), True)
        AddIn.PressOK("North")
        _sheet.Range("C3").Select()

        AsTheUserWithNoErrorBox(Sub()
            MenuItems.XDIFMenuEditActiveTable()
            AddIn.PressOK("East")
        End Sub)

        Assert.Equal({"Delta LLC", Nothing}, {_sheet.Range("C3").Value, _sheet.Range("D3").Value})

        AsTheUserWithNoErrorBox(Sub()
            MenuItems.XDIFMenuEditActiveTable()
            AddIn.PressOK("North")
        End Sub)
        Assert.Equal({"Alpha Ltd", "Gamma Inc", Nothing}, {_sheet.Range("C3").Value, _sheet.Range("D3").Value, _sheet.Range("E3").Value})
    End Sub

    <Fact>
    Public Sub A_refresh_to_no_rows_keeps_the_header_and_a_failing_one_is_reported_and_changes_nothing()
        InsertList()
        _sheet.Range("B3").Select()
        AsTheUserWithNoErrorBox(Sub()
            MenuItems.XDIFMenuEditActiveList()
            ' West has no customers, so the refresh returns zero rows.
            AddIn.PressOK("West")
        End Sub)
        ' The header row survives an empty result, and the data rows are cleared.
        Assert.Equal({"name", Nothing, Nothing}, {_sheet.Range("B2").Value, _sheet.Range("B3").Value, _sheet.Range("B4").Value})
        ' The destination range name on the header cell is still found, so the emptied list is
        ' still recognised as an object.
        Assert.NotNull(DestinationRangeHelpers.GetDestinationRangeName(_sheet.Range("B2")))

        ' The list's query broken in the configuration.
        File.WriteAllText(_listsFile, ListsXml.Replace("FROM customers", "FROM no_such_table"))
        ' Same load, reset and credential sequence as the constructor, so the broken query is the
        ' one used. The list already in the sheet keeps its place.
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        ' Overwriting the header cell makes any write by the failing refresh visible.
        _sheet.Range("B2").Value = "changed"
        _sheet.Range("B2").Select()
        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            MenuItems.XDIFRefreshObject()
            Assert.Contains(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
        ' After the failure B2 still holds the typed text, so nothing was written.
        Assert.Equal("changed", _sheet.Range("B2").Value)
    End Sub

    <Fact>
    Public Sub A_deleted_list_leaves_neither_its_cells_nor_its_names()
        InsertList()
        ' C3 is a balance cell inside the list. Deleting from any cell of the object removes the
        ' whole list.
        _sheet.Range("C3").Select()

        AsTheUserWithNoErrorBox(Sub() MenuItems.XDIFContextMenuDeleteObject())

        Assert.Null(_sheet.Range("B3").Value)
        ' The destination name is gone as well as the values, so no stale object is left at B3.
        Assert.Null(DestinationRangeHelpers.GetDestinationRangeName(_sheet.Range("B3")))
    End Sub

    <Fact>
    Public Sub A_cancelled_refresh_refreshes_nothing_until_the_engine_is_idle_again()
        InsertList()
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()

        Using user = ListManageTests.User()
            ' Cancelling sets the data engine's cancellation flag. While it is set, a refresh
            ' shows a message box and writes nothing.
            Call New InsightRibbon().CancelRefreshButton_Action(Nothing)
            Assert.True(Globals.DataEngine.IsCancellationRequested)
            MenuItems.XDIFRefreshObject()

            Assert.Contains(user.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
        Assert.Equal("changed", _sheet.Range("B3").Value)

        ' The flag is not reset by the test; it is expected to clear on its own. The loop polls
        ' every 100 ms for up to 10 seconds. If the flag is still set after that, the final assert
        ' is the one that fails.
        Dim deadline = Date.Now.AddSeconds(10)
        While Globals.DataEngine.IsCancellationRequested AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        MenuItems.XDIFRefreshObject()
        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub Clearing_the_cache_drops_the_query_results_the_engine_holds()
        InsertList()
        ' Inserting the list leaves at least one entry in the engine's "Completed Queries"
        ' statistic.
        Assert.NotEqual(0, Globals.DataEngine.GetQueryCacheStatistics()("Completed Queries"))

        Using user = ListManageTests.User()
            Call New InsightRibbon().ClearCacheButton_Action(Nothing)
            ' Clearing the cache raises exactly one dialog, which User answers with OK or Yes.
            Assert.Single(user.Closed)
        End Using

        Assert.Equal(0, Globals.DataEngine.GetQueryCacheStatistics()("Completed Queries"))
    End Sub

    <Fact>
    Public Sub Reset_rebuilds_the_list_from_its_query()
        InsertList()
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()

        Using user = ListManageTests.User()
            MenuItems.XDIFResetObject()
            ' A reset raises no dialog at all, not even a confirmation.
            Assert.Empty(user.Closed)
        End Using

        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub The_query_editor_rebuilds_the_list_on_OK_and_leaves_it_on_Cancel()
        InsertList()
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()

        ' This guard closes every form without pressing OK, and the query editor treats that as a
        ' cancel.
        Using user As New DialogGuard(act:=Sub(f) f.Close())
            MenuItems.XDIFMenuEditColumnsActiveList()
            Assert.Contains(user.Closed, Function(title) title.StartsWith(": Query Editor"))
        End Using
        Assert.Equal("changed", _sheet.Range("B3").Value)

        ' Here User presses OK in the query editor, and the list is rebuilt from its query.
        AsTheUserWithNoErrorBox(Sub() MenuItems.XDIFMenuEditColumnsActiveList())
        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    ''' <summary>The object manager as the ribbon opens it, once it has listed the sheet's objects.</summary>
    Private Function OpenObjectManager() As ObjectManager
        _sheet.Activate()
        _sheet.Range("B3").Select()
        ' The ribbon button opens the manager. ObjectManager.Instance is then the open form.
        Call New InsightRibbon().ListAndTableManagerButton_Action(Nothing)
        Dim manager = ObjectManager.Instance
        Dim deadline = Date.Now.AddSeconds(10)
        ' Messages are pumped until the binding source has at least one entry or 10 seconds pass.
        ' After the deadline the manager is returned anyway, and the callers' asserts report the
        ' empty list.
        Do
            Application.DoEvents()
        Loop Until manager.NameInfoCollectionBindingSource.Count > 0 OrElse Date.Now > deadline
        Return manager
    End Function

    <Fact>
    Public Sub The_object_manager_lists_the_sheet_s_list_and_deletes_it()
        InsertList()
        Dim manager = OpenObjectManager()
        Try
            ' Single requires exactly one entry. Its UniqueId matches the data object at B3, so
            ' the manager lists just this list.
            Assert.Equal(RangeHelpers.GetDataObject(_sheet.Range("B3")).UniqueId, CType(manager.NameInfoCollectionBindingSource.Cast(Of Object)().Single(), NameInfo).UniqueId)

            AsTheUserWithNoErrorBox(Sub() manager.DeleteButton.PerformClick())
            ' Deletion is finished through the message loop, so the test waits until both the
            ' manager's entry and the cell values are gone.
            AddIn.RunMessageLoopUntil(Function() manager.NameInfoCollectionBindingSource.Count = 0 AndAlso _sheet.Range("B3").Value Is Nothing)
            Assert.Equal(0, manager.NameInfoCollectionBindingSource.Count)
            Assert.Null(_sheet.Range("B3").Value)
        Finally
            ' Closing in Finally keeps the manager's single instance from outliving a failed test.
            manager.Close()
        End Try
    End Sub

    <Fact>
    Public Sub The_object_manager_edits_the_parameters_of_the_list()
        InsertList()
        Dim manager = OpenObjectManager()
        Try
            AsTheUserWithNoErrorBox(Sub()
                ' EditList opens the list's arguments dialog, which is left to PressOK.
                manager.EditList.PerformClick()
                AddIn.PressOK("East")
            End Sub)
            Assert.Equal("Delta LLC", _sheet.Range("B3").Value)
        Finally
            manager.Close()
        End Try
    End Sub

    <Fact>
    Public Sub The_object_manager_migrates_a_list_whose_source_is_renamed_to_its_upgrade_target()
        InsertList()
        ' The list is configured under a new name now, with the upgrade from the old one.
        File.WriteAllText(_listsFile, ListsXml.Replace("Name=""Customers"" DisplayName=""Customers""", "Name=""Clients"" DisplayName=""Clients""").
                          Replace("</Lists>", "</Lists><WorkbookUpgrade Name=""Renamed"" Enabled=""true""><ConversionMaps>" &
                                  "<Mapping Enabled=""true"" From=""Customers"" To=""Clients"" Type=""TypeToName"" /></ConversionMaps>" &
                                  "<Messages><Message Name=""MigrateObjects"">Move the lists to their new names?</Message></Messages>" &
                                  "<SupportedDataProviders><SupportedDataProvider>PostgreSQL</SupportedDataProvider></SupportedDataProviders></WorkbookUpgrade>"))
        ' After the reload, the list in the sheet still refers to Customers, which the
        ' configuration no longer defines.
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()
        ConnectionManager.SetCredentials(ConnectionManager.GetConnection(1), "insight", Encryption.EncryptString("insight"), True)
        _sheet.Range("B3").Value = "changed"
        _sheet.Range("B3").Select()

        Dim manager = OpenObjectManager()
        Try
            ' The sheet's only object is flagged invalid because its source name no longer
            ' resolves.
            Assert.False(CType(manager.NameInfoCollectionBindingSource(0), NameInfo).IsValid)
            ' User answers the MigrateObjects question with OK or Yes.
            AsTheUserWithNoErrorBox(Sub() manager.MigrateButton.PerformClick())
        Finally
            manager.Close()
        End Try
        ' The migrated list is refreshed after the manager closes, so the test waits for B3 to be
        ' rewritten.
        AddIn.RunMessageLoopUntil(Function() "Alpha Ltd".Equals(_sheet.Range("B3").Value))

        Dim list = RangeHelpers.GetDataObject(_sheet.Range("B3"))
        ' The object in the sheet is now bound to the Clients list named by the mapping's To
        ' attribute.
        Assert.Equal("Clients", list.XDIFObject.Name)
        Assert.Equal("Alpha Ltd", _sheet.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub Activation_names_the_sheets_where_a_pivot_table_is_protected_from_its_refresh()
        ListAndTableFunctions.InsertPivotTable(New PivotTable(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.PivotTable), XDIFObjectType.PivotTable)
        AddIn.PressOK("North")
        Dim messages As New List(Of String)
        ' With a Nothing filter, every form is handled. The texts of the controls named
        ' MessageLabel and DetailTextbox, found at any depth, are joined by a space and recorded.
        Using guard As New DialogGuard(Nothing, Sub(f)
                                                   messages.Add(String.Join(" ", {"MessageLabel", "DetailTextbox"}.SelectMany(Function(n) f.Controls.Find(n, True)).Select(Function(c) c.Text)))
                                                   f.Close()
                                               End Sub)
            ListAndTableFunctions.CheckForProtectedSheets()
            ' No sheet is protected yet, so the check raises no message.
            Assert.Empty(messages)

            _sheet.Protect()
            ListAndTableFunctions.CheckForProtectedSheets()
            ' The message may arrive later through the message loop, so messages are pumped for up
            ' to 5 seconds.
            Dim deadline = Date.Now.AddSeconds(5)
            While messages.Count = 0 AndAlso Date.Now < deadline
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
        End Using

        ' The message names the sheet as workbook!sheet.
        Assert.Contains(messages, Function(m) m.Contains("Cannot Edit Pivot On Protected Sheet") AndAlso m.Contains(_sheet.Parent.Name & "!" & _sheet.Name))
    End Sub

    ''' <summary>
    ''' REGIONBALANCE sums a region's balances. Its RegionCustomers drill-down lists that region's
    ''' customers, with name as the Key column and balance as the CompareValue column for comparing
    ''' two cells.
    ''' </summary>
    Private Const FunctionsXml As String = "<RootInfo><Functions>" &
        "<Function Name=""REGIONBALANCE"" ConnectionNo=""1"">" &
        "<Query><QueryText>SELECT SUM(balance) FROM customers WHERE region = @Region</QueryText></Query>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>" &
        "<DrillDowns><DrillDown Name=""RegionCustomers"" Caption=""Customers"" Visible=""True"" ConnectionNo=""1"">" &
        "<DrillDownQuery><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></DrillDownQuery>" &
        "<Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>" &
        "<Columns><Column DataField=""name"" HeaderText=""name"" CompareType=""Key"" /><Column DataField=""balance"" HeaderText=""balance"" CompareType=""CompareValue"" /></Columns>" &
        "</DrillDown></DrillDowns></Function></Functions></RootInfo>"

    ''' <summary>
    ''' REGIONBALANCE of North in A1 and of East in A2 of the sheet, the function configured with a
    ''' drill-down to the region's customers; the right-click entry on the cells that runs the macro.
    ''' </summary>
    Private Function RightClickEntry(excel As Excel.ApplicationClass, cells As String, macro As String, run As Func(Of Integer)) As Excel.CommandBarControl
        AddIn.UseConfigurationFile("Regions.function", FunctionsXml)
        _sheet.Range("A1").Formula = "=REGIONBALANCE(""North"")"
        _sheet.Range("A2").Formula = "=REGIONBALANCE(""East"")"
        ' The macro is registered before the right-click, so the built menu entry can run it.
        excel.RegisterMacro(macro, run)
        _sheet.Range(cells).Select()
        excel.RightClick(excel.ActiveSheet.Range(cells))
        Dim all As Func(Of Excel.CommandBarControls, IEnumerable(Of Excel.CommandBarControl)) = Nothing
        all = Function(controls) controls.Cast(Of Excel.CommandBarControl)().SelectMany(Function(c) If(c.Controls Is Nothing, {c}, {c}.Concat(all(c.Controls))))
        ' First throws if no entry carries this OnAction, which fails the test.
        Return all(excel.CommandBars("Cell").Controls).First(Function(c) c.OnAction = macro)
    End Function

    <Fact>
    Public Sub A_drill_down_writes_the_customers_of_the_cell_s_region_on_a_sheet_of_its_own()
        Dim entry = RightClickEntry(AddIn.StartExcel(), "A1", "XDIFDrilldown", AddressOf MenuItems.XDIFDrilldown)
        Dim book = _sheet.Parent

        Using guard As New DialogGuard()
            entry.Execute()
            ' The drill-down queues its work. RunQueued is given a 500 ms delay task before the
            ' guard is checked.
            AddIn.RunQueued(Threading.Tasks.Task.Delay(500))
            Assert.Empty(guard.Closed)
        End Using

        ' Single requires exactly one sheet besides the original, so the drill-down wrote to
        ' exactly one new sheet.
        Dim drilled = book.Worksheets.Cast(Of IWorksheet)().Single(Function(s) s.Name <> _sheet.Name)
        Assert.Equal({"Alpha Ltd", "Gamma Inc"}, {drilled.Range("A2").Value, drilled.Range("A3").Value})
    End Sub

    <Fact>
    Public Sub A_compare_writes_the_customers_of_both_cells_regions_on_one_sheet()
        Dim entry = RightClickEntry(AddIn.StartExcel(), "A1:A2", "XDIFCompare", AddressOf MenuItems.XDIFCompare)
        Dim book = _sheet.Parent

        Using guard As New DialogGuard()
            entry.Execute()
            Assert.Empty(guard.Closed)
        End Using

        Dim compared = book.Worksheets.Cast(Of IWorksheet)().Single(Function(s) s.Name <> _sheet.Name)
        ' Rows 1 to 6 of column A are read as strings; Convert.ToString turns empty cells into "".
        ' The test checks only that customers of both regions appear, not where they sit.
        Dim names = Enumerable.Range(1, 6).Select(Function(row) Convert.ToString(compared.Range("A" & row).Value)).ToList()
        Assert.Contains("Alpha Ltd", names)
        Assert.Contains("Delta LLC", names)
    End Sub

End Class
