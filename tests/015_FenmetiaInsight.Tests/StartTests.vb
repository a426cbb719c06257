Imports System.Xml.Linq
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The add-in's start as Excel-DNA makes it: AutoOpen, then the ribbon (GetCustomUI and the
''' callbacks its XML names), then activation from the ribbon.
''' </summary>
<Collection("AddIn")>
Public Class StartTests

    Private Class StringTraceListener
        Inherits Diagnostics.TraceListener
        Private ReadOnly _text As New Text.StringBuilder()
        Public ReadOnly Property Text As String
            Get
                SyncLock _text
                    Return _text.ToString()
                End SyncLock
            End Get
        End Property
        Public Overrides Sub Write(message As String)
            SyncLock _text
                _text.Append(message)
            End SyncLock
        End Sub
        Public Overrides Sub WriteLine(message As String)
            SyncLock _text
                _text.AppendLine(message)
            End SyncLock
        End Sub
    End Class

    <Fact>
    Public Sub AutoOpen_gives_the_add_in_Excel_through_its_providers()
        Using guard As New DialogGuard()
            AddIn.StartExcel()

            Assert.Empty(guard.Closed)
        End Using
        Assert.Equal("16.0", ExcelProviders.Application.Version)
        Assert.IsType(Of ExcelDnaProvider.Application)(ExcelProviders.ThreadSafeApplication)
        Assert.NotNull(ExcelProviders.SpreadsheetGearApplication)
        Assert.NotNull(Globals.ApplicationInformation)
    End Sub

    <Fact>
    Public Sub Ribbon_XML_names_the_product_and_only_callbacks_the_ribbon_has()
        AddIn.StartExcel()
        Dim ribbon As New InsightRibbon()

        Dim xml = XElement.Parse(ribbon.GetCustomUI("Microsoft.Excel.Workbook"))

        Assert.Equal(AppSettingshelpers.ProductName, xml.Descendants().First(Function(e) e.Name.LocalName = "tab").Attribute("label").Value)
        Dim callbacks = xml.DescendantsAndSelf().Attributes().
            Where(Function(a) {"onAction", "getContent", "getVisible", "getEnabled", "getPressed", "onLoad", "loadImage"}.Contains(a.Name.LocalName)).
            Select(Function(a) a.Value).Distinct()
        Dim methods = GetType(InsightRibbon).GetMethods().Select(Function(m) m.Name)
        Assert.Empty(callbacks.Except(methods))
    End Sub

    <Fact>
    Public Sub Before_activation_only_the_activation_group_shows()
        AddIn.StartExcel()
        Dim ribbon As New InsightRibbon()
        Dim control As New RibbonControl With {.Id = "RefreshGroup"}
        Dim wasActivated = InsightAddIn.IsActivated
        InsightAddIn.IsActivated = False
        Try
            Assert.True(ribbon.VisibleBeforeActivated(control))
            Assert.False(ribbon.VisibleAfterActivated(control))
            Assert.True(ribbon.ActivateButtonEnabled(control))
        Finally
            InsightAddIn.IsActivated = wasActivated
        End Try
    End Sub

    <Fact>
    Public Sub Activation_is_refused_without_a_licence()
        AddIn.StartExcel()
        AddIn.WriteConfiguration()
        ExcelProviders.Application.Workbooks.Add()

        Dim trace As New StringTraceListener()
        Diagnostics.Trace.Listeners.Add(trace)
        ' Another test may have started the add-in behind the check; this one presses Activate
        ' on an add-in not yet activated.
        Dim wasActivated = InsightAddIn.IsActivated
        InsightAddIn.IsActivated = False
        Using guard As New DialogGuard(Function(f) f.Name <> "SplashScreen")
            Try
                Call New InsightRibbon().ActivateButton_Action(New RibbonControl With {.Id = "ActivateButton"})

                Assert.False(InsightAddIn.IsActivated)
                Assert.Contains(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
            Finally
                InsightAddIn.IsActivated = wasActivated
            End Try
        End Using
        Diagnostics.Trace.Listeners.Remove(trace)
        ' The configuration was read; the licence check stopped it before the connections.
        Assert.Contains("Loading configuration files", trace.Text)
        Assert.DoesNotContain("Testing connections", trace.Text)
        Assert.Contains(ResourceHelper.GetString("Messages\Licensing", "Generic_License_Error"), trace.Text)
    End Sub

    <Fact>
    Public Sub Behind_the_licence_check_the_add_in_is_activated()
        Using guard As New DialogGuard(Function(f) f.Name <> "SplashScreen")
            AddIn.ActivateBehindTheLicenceCheck()

            Assert.Empty(guard.Closed)
        End Using

        Assert.True(InsightAddIn.IsActivated)
        Assert.True(AddIn.Ribbon.Invalidations > 0)
        Assert.True(New InsightRibbon().VisibleAfterActivated(New RibbonControl With {.Id = "RefreshGroup"}))
        ' The configured function is Excel's: a cell's formula (Application.Run here) reaches the database.
        Assert.Equal(1510.5, CDbl(ExcelProviders.Application.Run("REGIONBALANCE", "North")))
        ' Excel's events reach the add-in's handlers: a sheet activated refreshes the ribbon's dashboard button.
        AddIn.Ribbon.InvalidatedControls.Clear()
        ExcelProviders.Application.ActiveWorkbook.Worksheets.Add().Activate()
        Assert.Contains("DashboardModeButton", AddIn.Ribbon.InvalidatedControls)
    End Sub

    ''' <summary>
    ''' Runs the host (the add-ins' Excel) with the given arguments and the shipped configuration;
    ''' gives its output. The registry is put back after, as it names what the add-in of the tests loaded.
    ''' </summary>
    Private Shared Function RunHost(ParamArray args As String()) As String
        Dim names = {"ProviderFile", "ConfigurationFile", "ConfigPath", "MenuFile", "FeatureFile"}
        Dim before = names.Select(AddressOf RegistryManager.GetValue).ToList()
        AddIn.UseShippedConfiguration()
        Try
            Return RunProcess(args)
        Finally
            For i = 0 To names.Length - 1
                RegistryManager.SetValue(names(i), before(i))
            Next
        End Try
    End Function

    Private Shared Function RunProcess(args As String()) As String
        Dim host = Path.Combine(Directory.GetParent(AddIn.ShippedConfiguration).Parent.FullName, "host", "InsightHost", "bin", "Debug", "net48", "InsightHost.exe")
        Dim start As New Diagnostics.ProcessStartInfo("mono", String.Join(" ", {host}.Concat(args).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using process = Diagnostics.Process.Start(start)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output = process.StandardOutput.ReadToEndAsync()
            If Not process.WaitForExit(120000) Then process.Kill()
            Return output.Result & errors.Result
        End Using
    End Function

    <Fact>
    Public Sub The_host_loads_the_ribbon_and_activation_refuses_without_a_licence()
        Dim script = Path.GetTempFileName()
        File.WriteAllLines(script, {"press ActivateButton", "wait 2000", "forms", "close XDIFMsgBox", "quit"})

        Dim output = RunHost(script)

        Assert.Matches("ready: \d+ add-in\(s\), [1-9]\d* ribbon\(s\)", output)
        Assert.Contains("Loading configuration files", output)
        Assert.Contains("XDIFMsgBox: ", output)
        Assert.Contains(ResourceHelper.GetString("Messages\Licensing", "Generic_License_Error"), output)
        Assert.DoesNotContain("Testing connections", output)
        ' The host runs the add-ins as Excel does, with no managed entry assembly: the message gives the add-in's version.
        Assert.Contains($"Insight: {GetType(InsightAddIn).Assembly.GetName().Version.ToString(3)} (", output)
    End Sub

    <Fact>
    Public Sub A_host_script_behind_the_licence_check_inserts_a_list_with_a_typed_value_and_answers_its_right_click_menu()
        Dim script = Path.GetTempFileName()
        File.WriteAllLines(script, {"run ActivateBehindTheLicenceCheck", "select B2", "press VerticalListDynamicMenu/Customers",
            "type ArgumentsDialog valueTextbox00 South", "click ArgumentsDialog ButtonOK", "wait 3000", "get B3:C4",
            "rightclick B2", "menu Remove List", "# the question is open", "forms", "close", "menu Remove List", "quit"})

        Dim output = RunHost("-a", "FenmetiaInsight.dll;" & GetType(HostMacros).Assembly.Location, script)

        ' The South rows only, from the value typed; the question asked before the list is removed.
        Assert.Contains("Beta plc" & vbTab & "0" & vbLf & vbTab & vbLf, output)
        Assert.Contains(" | Remove the headerrowlist 'Customers", output)
        ' Each command ran, but a second pick: the right-click menu closed with the first.
        Assert.Equal({"error: InvalidOperationException: No entry Remove List to pick in the right-click menu"},
                     output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("error:")))
    End Sub

End Class
