Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The ribbon's smaller jobs on the activated add-in: dashboard mode, the workbook's refresh
''' options, Excel's threading options, About, diagnostics, logging to a file and literal
''' parameters.
''' </summary>
<Collection("AddIn")>
Public Class RibbonJobTests

    ''' <summary>Finds a control of a form by name, however deep.</summary>
    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        ' Controls.Find with True searches every depth. Single throws if the name is missing or
        ' repeated, and DirectCast throws if the control is of another type.
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub Dashboard_mode_hides_and_shows_the_gridlines_and_headings_of_the_window()
        AddIn.ActivateBehindTheLicenceCheck()
        ExcelProviders.Application.Workbooks.Add()
        Dim ribbon As New InsightRibbon()
        Dim window = ExcelProviders.Application.ActiveWindow

        ' The button toggles. The first press turns the mode on and hides both gridlines and
        ' headings; the second turns it off and shows both again.
        ribbon.DashboardModeButton_Action(Nothing)
        Assert.True(ribbon.DashboardModeGetPressed_Action(Nothing))
        Assert.False(window.DisplayGridlines OrElse window.DisplayHeadings)

        ribbon.DashboardModeButton_Action(Nothing)
        Assert.False(ribbon.DashboardModeGetPressed_Action(Nothing))
        Assert.True(window.DisplayGridlines AndAlso window.DisplayHeadings)
    End Sub

    <Fact>
    Public Sub Refresh_and_threading_options_are_saved_as_chosen()
        AddIn.ActivateBehindTheLicenceCheck()
        ExcelProviders.Application.Workbooks.Add()
        Dim ribbon As New InsightRibbon()

        ' Refresh options gets refresh on open ticked. Threading options gets enabled, manual mode
        ' and 3 threads. Any other form is closed so the test cannot hang.
        Using user As New DialogGuard(act:=Sub(f)
                                               If TypeOf f Is RefreshOptions Then
                                                   Find(Of CheckBox)(f, "RefreshCheckBox").Checked = True
                                                   Find(Of Button)(f, "OKButton").PerformClick()
                                               ElseIf TypeOf f Is ThreadingOptions Then
                                                   Find(Of CheckBox)(f, "EnableCheckBox").Checked = True
                                                   Find(Of RadioButton)(f, "ManualThreadingRadioButton").Checked = True
                                                   Find(Of NumericUpDown)(f, "NumericUpDown1").Value = 3
                                                   Find(Of Button)(f, "okButton").PerformClick()
                                               Else
                                                   f.Close()
                                               End If
                                           End Sub)
            ribbon.RefreshOptionsButton_Action(Nothing)
            ribbon.ThreadingButton_Action(Nothing)

            ' Exactly two forms were closed, so no extra dialog or message appeared.
            Assert.Equal(2, user.Closed.Count)
        End Using
        Assert.True(NameManager.GetRefreshOnOpen())
        ' Activate on open was left unticked and must stay false.
        Assert.False(NameManager.GetActivateOnOpen())
        Dim threading = ExcelProviders.Application.MultiThreadedCalculation
        Assert.True(threading.Enabled)
        Assert.Equal(3, threading.ThreadCount)
        Assert.Equal(xlThreadMode.xlThreadModeManual, threading.ThreadMode)
    End Sub

    <Fact>
    Public Sub About_names_the_product_and_its_version()
        AddIn.ActivateBehindTheLicenceCheck()
        ' Filled inside the callback before the form closes; if About never shows, it stays
        ' Nothing and the StartsWith below fails.
        Dim shown As String = Nothing
        Using user As New DialogGuard(act:=Sub(f)
                                               shown = Find(Of Label)(f, "LabelProduct").Text & " " & Find(Of Label)(f, "LabelVersion").Text
                                               f.Close()
                                           End Sub)
            Call New InsightRibbon().AboutButton_Action(Nothing)
        End Using

        Assert.StartsWith(AppSettingshelpers.ProductName & " ", shown)
        ' ToString(3) gives major.minor.build, e.g. 2.4.1.
        Assert.Contains(Globals.ApplicationInformation.Version.ToString(3), shown)
    End Sub

    <Fact>
    Public Sub Logging_writes_the_trace_to_a_log_file_until_it_is_switched_off()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim ribbon As New InsightRibbon()
        Dim logs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppSettingshelpers.ProductName, "Logs")
        ' The "N" format makes a 32-digit marker that no earlier run's log can already contain.
        Dim marker = "logged " & Guid.NewGuid().ToString("N")

        ' The Finally turns logging off even when an assertion fails, so later tests do not keep
        ' writing to the file.
        ribbon.LoggingCheckBox_Action(Nothing, True)
        Try
            Assert.True(ribbon.LoggingCheckBox_Pressed(Nothing))
            Diagnostics.Trace.WriteLine(marker)
        Finally
            ribbon.LoggingCheckBox_Action(Nothing, False)
        End Try
        ' Written after logging is off, so it must be absent from every log file.
        Diagnostics.Trace.WriteLine(marker & " after")

        ' All log files in the folder are read and joined, so the test does not depend on the log
        ' file's name.
        Dim text = String.Join(vbLf, Directory.GetFiles(logs, "*.log").Select(Function(f) ReadShared(f)))
        Assert.Contains(marker, text)
        Assert.DoesNotContain(marker & " after", text)
    End Sub

    <Fact>
    Public Sub With_literal_parameters_a_function_query_takes_its_values_as_text()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim ribbon As New InsightRibbon()
        ' The registered delegate is invoked directly, not through a cell.
        Dim regionBalance = ExcelDna.Integration.ExcelIntegration.Functions("REGIONBALANCE")

        ribbon.LiteralParameterCheckBox_Action(Nothing, True)
        Try
            Assert.Equal(PassParametersAs.Literal, ConnectionManager.GetConnection(1).DataProvider.PassParametersAs)
            Assert.Equal(87.25, CDbl(regionBalance.DynamicInvoke("East")))
            ' A value holding an apostrophe, passed as text, must not yield an Excel error; the
            ' returned value is the failure message.
            Dim quoted = regionBalance.DynamicInvoke("O'Neil")
            Assert.False(ExcelProviders.Application.IsError(quoted), Convert.ToString(quoted))
        Finally
            ribbon.LiteralParameterCheckBox_Action(Nothing, False)
        End Try
        Assert.NotEqual(PassParametersAs.Literal, ConnectionManager.GetConnection(1).DataProvider.PassParametersAs)
    End Sub

    <Fact>
    Public Sub Diagnostics_show_the_activated_engine_cache_and_the_query_counters()
        AddIn.ActivateBehindTheLicenceCheck()

        Call New InsightRibbon().DiagnosticsButton_Action(Nothing)
        ' Last takes the most recently opened diagnostics form if others are open.
        Dim form = Application.OpenForms.OfType(Of InsightForm(Of DiagnosticsExplorer))().Last()
        Try
            ' The first cell of each statistics row is its label.
            Dim statistics = form.ChildControl.StatisticsDataGridView.Rows.Cast(Of DataGridViewRow)().Select(Function(row) CStr(row.Cells(0).Value))
            Assert.Equal({"Data tables", "Data rows", "Size (MB)"}, statistics)
        Finally
            form.Close()
        End Try

        MenuItems.Diagnostics_Command()
        Dim counters = CountersDialog.Instance()
        Try
            Assert.True(counters.Visible)
        Finally
            counters.Close()
        End Try
    End Sub

    Private Shared Function ReadShared(file As String) As String
        ' FileShare.ReadWrite lets a log file be opened while the trace listener may still hold it
        ' for writing.
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(stream)
            Return reader.ReadToEnd()
        End Using
    End Function

End Class
