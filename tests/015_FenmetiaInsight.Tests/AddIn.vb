Imports ExcelDna.Integration
Imports Fenmetia.Insight.Interfaces.Excel

Friend Class RibbonControl
    Implements ExcelDna.Integration.CustomUI.IRibbonControl
    Public Property Id As String Implements ExcelDna.Integration.CustomUI.IRibbonControl.Id
    Public Property Tag As String Implements ExcelDna.Integration.CustomUI.IRibbonControl.Tag
    Public ReadOnly Property Context As Object Implements ExcelDna.Integration.CustomUI.IRibbonControl.Context
End Class

''' <summary>
''' Excel and Excel-DNA's part, as the host plays it: the in-process Excel that ExcelDnaUtil hands
''' over, with the add-in's macros registered by name; the configuration files an installation has,
''' found through the registry; and a guard that closes (and records) any dialog the add-in shows,
''' so a failure cannot leave a test waiting on a modal form.
''' </summary>
Friend NotInheritable Class AddIn

    Private Shared ReadOnly _lock As New Object
    Private Shared _excel As Excel.ApplicationClass

    ''' <summary>The Excel the add-in runs in (one per test run, as in Excel).</summary>
    Friend Shared Function StartExcel() As Excel.ApplicationClass
        SyncLock _lock
            If _excel Is Nothing Then
                _excel = DirectCast(CreateObject("Excel.Application"), Excel.ApplicationClass)
                ExcelDnaUtil.Application = _excel
                DnaLibrary.CurrentLibrary = New DnaLibrary("Insight")
                ' What Excel-DNA registers (the add-in's macros Activate runs) and registers later
                ' (the configured functions) is Excel's to run.
                AddHandler ExcelIntegration.Registered, Sub(name, macro) _excel.RegisterMacro(name, macro)
                _excel.RegisterMacro("ExcelCallBackTest", New Action(AddressOf MenuItems.ExcelCallBackTest))
                _excel.RegisterMacro("Build2003AfterActivateMenu", New Func(Of Object)(AddressOf Menu.Build2003AfterActivateMenu))
                _excel.RegisterMacro("BuildFunctions", New Action(AddressOf InsightAddIn.BuildFunctions))
                ' The visualisation add-in's macros, as the host stands them in (VisualisationMacros).
                For Each m In GetType(VisualisationMacros).GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    _excel.RegisterMacro(m.Name, [Delegate].CreateDelegate(GetType(Action(Of String)), m))
                Next
                Call New InsightAddIn().AutoOpen()
            End If
            Return _excel
        End SyncLock
    End Function

    ''' <summary>
    ''' What activation sets up once the licence is accepted: the background UI thread the
    ''' add-in's modeless panes hand their message boxes back to.
    ''' </summary>
    Friend Shared Sub StartBackgroundUI()
        BackgroundUIAppContext.EnsureBackgroundTask()
        Dim started = Date.Now
        While BackgroundUIAppContext.BackgroundUIThread Is Nothing AndAlso Date.Now < started.AddSeconds(10)
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Excel's message loop on the test thread, while a job waits on it: the thread's dispatcher
    ''' queue (the work the add-in's background waits send back to the thread that started them),
    ''' the queued macros and the forms' messages, until done gives True or 30 seconds pass.
    ''' </summary>
    Friend Shared Function RunMessageLoopUntil(done As Func(Of Boolean)) As Boolean
        Dim until = Date.Now.AddSeconds(30)
        While Not done() AndAlso Date.Now < until
            Dim frame As New System.Windows.Threading.DispatcherFrame()
            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
            System.Windows.Threading.Dispatcher.PushFrame(frame)
            ExcelAsyncUtil.RunQueuedMacros(Sub(ex) Throw ex)
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return done()
    End Function

    Friend Const ProvidersXml As String = "<RootInfo>
  <DataProviders>
    <DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql""
                  ConnectionString=""Host=@Server;Database=@Database;Username=@UserName;Password=@Password"" ParameterPrefix=""@"" />
  </DataProviders>
</RootInfo>"

    Friend Const FeaturesXml As String = "<RootInfo>
  <Features>
    <Feature Name=""Visualisation"" Description=""Visualisations"" IsVisible=""true"" />
  </Features>
</RootInfo>"

    Friend Const ConnectionsXml As String = "<RootInfo>
  <Connections>
    <Connection ConnectionNo=""1"" DataProviderName=""PostgreSQL"" Description=""Sample"" Server=""127.0.0.1"" Database=""insight"" />
  </Connections>
</RootInfo>"

    ''' <summary>The configuration shipped with the add-in (015_FenmetiaInsight/config).</summary>
    Friend Shared ReadOnly Property ShippedConfiguration As String
        Get
            Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not Directory.Exists(Path.Combine(folder.FullName, "015_FenmetiaInsight", "config"))
                folder = folder.Parent
            End While
            Return Path.Combine(folder.FullName, "015_FenmetiaInsight", "config")
        End Get
    End Property

    ''' <summary>Points the registry at the shipped configuration, as setup does.</summary>
    Friend Shared Sub UseShippedConfiguration()
        Dim folder = ShippedConfiguration
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", Path.Combine(folder, "Insight.con"))
        RegistryManager.SetValue("ConfigPath", Path.Combine(folder, "Config"))
        RegistryManager.SetValue("MenuFile", Nothing)
        RegistryManager.SetValue("FeatureFile", Path.Combine(folder, "Features.xml"))
    End Sub

    ''' <summary>The ribbon Excel loaded (its onLoad got it); counts its invalidations.</summary>
    Friend Shared ReadOnly Ribbon As New RibbonUI()

    Private Shared _activated As Boolean

    ''' <summary>
    ''' Starts the add-in behind the licence check, with the shipped configuration: AutoOpen and the
    ''' ribbon's onLoad as Excel does them, then what InsightAddIn.Activate does before the check
    ''' (configuration loaded, managers loaded and its file changes handed to the add-in's reset,
    ''' through LoadManagers) and after it, through ActivateLicensed and
    ''' AfterActivated as Activate calls them (connections tested, menus and functions built and
    ''' registered with Excel, handlers attached, IsActivated, ribbon invalidated). Activates once;
    ''' a later call reloads the shipped configuration if a test pointed the registry elsewhere.
    ''' </summary>
    Friend Shared Sub ActivateBehindTheLicenceCheck()
        SyncLock _lock
            StartExcel()
            Dim reload = Not _activated OrElse RegistryManager.ConfigurationFile <> Path.Combine(ShippedConfiguration, "Insight.con")
            If reload Then
                UseShippedConfiguration()
                ConfigurationManager.Load()
            End If
            If _activated Then
                If reload Then InsightAddIn.ResetManagers()
                InsightAddIn.IsActivated = True
                Return
            End If
            If InsightAddIn.InsightRibbon Is Nothing Then Call New InsightRibbon().Ribbon_Loaded(Ribbon)
            ActivateAfterTheCheck()
            _activated = True
        End SyncLock
        StartBackgroundUI()
    End Sub

    ''' <summary>
    ''' What Activate does on the started add-in, its configuration loaded, around the licence
    ''' check: the managers loaded, then ActivateLicensed and AfterActivated (also the host's
    ''' macro HostMacros.ActivateBehindTheLicenceCheck).
    ''' </summary>
    Friend Shared Sub ActivateAfterTheCheck()
        Dim application = ExcelProviders.Application
        Dim preventExcelInteractionDuringShutdown As Boolean
        SplashScreen.ShowSplash(False)
        Try
            InsightAddIn.LoadManagers()
            ' The user signed in to the connection at the License Manager's prompt: with the login
            ' the connection is configured with, else as the local database's user insight.
            Dim connection = ConnectionManager.GetConnection(1)
            If String.IsNullOrEmpty(connection.ConnectionInfo.UserName) Then
                ConnectionManager.SetCredentials(connection, "insight", Encryption.EncryptString("insight"), True)
            Else
                ConnectionManager.SetCredentials(connection.ConnectionInfo, True)
            End If
            InsightAddIn.ActivateLicensed(application, preventExcelInteractionDuringShutdown)
        Finally
            SplashScreen.CloseSplash()
        End Try
        InsightAddIn.AfterActivated(application)
    End Sub

    ''' <summary>
    ''' Writes a providers file and a .con file to a new folder and points the registry at them;
    ''' returns the .con file.
    ''' </summary>
    ''' <summary>
    ''' Opens the ribbon's dynamic menu and presses its button for the object named, as Excel does:
    ''' the button's onAction called with its id and tag.
    ''' </summary>
    Friend Shared Sub PressMenuButton(menu As String, tag As String)
        Dim ribbon As New InsightRibbon()
        Dim content = XElement.Parse(CStr(CallByName(ribbon, menu & "_Content", CallType.Method, New RibbonControl With {.Id = menu})))
        Dim button = content.Descendants().Single(Function(b) CStr(b.Attribute("tag")) = tag)
        CallByName(ribbon, CStr(button.Attribute("onAction")), CallType.Method, New RibbonControl With {.Id = CStr(button.Attribute("id")), .Tag = tag})
    End Sub

    ''' <summary>Waits for the task, then runs what the add-in queues until it has been idle a while.</summary>
    Friend Shared Sub RunQueued(task As Threading.Tasks.Task)
        Assert.True(task.ContinueWith(Sub(t) Return).Wait(20000))
        Dim idle = 0
        Dim deadline = Date.Now.AddSeconds(20)
        Do
            Application.DoEvents()
            If ExcelAsyncUtil.RunQueuedMacros(Sub(ex) Throw ex) > 0 Then idle = 0 Else idle += 1
            Threading.Thread.Sleep(50)
        Loop While idle < 6 AndAlso Date.Now < deadline
    End Sub

    ''' <summary>Types the parameter value into the open arguments dialog, presses OK and lets its build run.</summary>
    Friend Shared Sub PressOK(Optional value As String = Nothing)
        Dim dialog = Application.OpenForms.OfType(Of ArgumentsDialog)().Single()
        If value IsNot Nothing Then
            Dim box = dialog.Controls.Find("valueTextbox00", True).Single()
            box.Focus()
            box.Text = value
        End If
        ExcelAsyncUtil.RunQueuedMacros(Sub(ex) Return)
        dialog.ButtonOK.PerformClick()
        RunQueued(dialog.QueryTask)
    End Sub

    Friend Shared Function WriteConfiguration(Optional connectionsXml As String = ConnectionsXml) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "FenmetiaInsightTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Config"))
        File.WriteAllText(Path.Combine(folder, "Providers.xml"), ProvidersXml)
        File.WriteAllText(Path.Combine(folder, "Features.xml"), FeaturesXml)
        Dim con = Path.Combine(folder, "Insight.con")
        File.WriteAllText(con, connectionsXml)
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", con)
        RegistryManager.SetValue("ConfigPath", Path.Combine(folder, "Config"))
        RegistryManager.SetValue("MenuFile", Nothing)
        RegistryManager.SetValue("FeatureFile", Path.Combine(folder, "Features.xml"))
        Return con
    End Function

    ''' <summary>
    ''' The shipped connection with one configuration file of the test's own (its name and XML),
    ''' loaded, and the add-in's managers reset to it.
    ''' </summary>
    Friend Shared Sub UseConfigurationFile(name As String, xml As String)
        Dim con = WriteConfiguration(File.ReadAllText(Path.Combine(ShippedConfiguration, "Insight.con")))
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(con), "Config", name), xml)
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()
    End Sub

End Class

''' <summary>The ribbon as Excel hands it to the add-in's onLoad; records what the add-in invalidates.</summary>
Friend NotInheritable Class RibbonUI
    Implements ExcelDna.Integration.CustomUI.IRibbonUI

    Friend Property Invalidations As Integer
    Friend ReadOnly Property InvalidatedControls As New List(Of String)

    Public Sub Invalidate() Implements ExcelDna.Integration.CustomUI.IRibbonUI.Invalidate
        Invalidations += 1
    End Sub

    Public Sub InvalidateControl(ControlID As String) Implements ExcelDna.Integration.CustomUI.IRibbonUI.InvalidateControl
        InvalidatedControls.Add(ControlID)
    End Sub

End Class

''' <summary>
''' Closes every form that opens while it is alive, from a timer thread (the form's own thread does
''' the closing, also inside a modal form's message loop), and keeps their titles.
''' </summary>
Friend NotInheritable Class DialogGuard
    Implements IDisposable

    Private ReadOnly _known As HashSet(Of Form)
    Private ReadOnly _timer As Threading.Timer
    Private ReadOnly _closing As Func(Of Form, Boolean)
    Private ReadOnly _act As Action(Of Form)
    Private ReadOnly _closed As New List(Of String)

    ''' <param name="closing">Which open forms to close (all by default).</param>
    ''' <param name="act">What the user does on such a form, on its thread (closes it by default).</param>
    Friend Sub New(Optional closing As Func(Of Form, Boolean) = Nothing, Optional act As Action(Of Form) = Nothing)
        _closing = If(closing, Function(f) True)
        _act = If(act, Sub(f) f.Close())
        _known = New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        _timer = New Threading.Timer(AddressOf CloseForms, Nothing, 200, 200)
    End Sub

    Friend ReadOnly Property Closed As List(Of String)
        Get
            SyncLock _closed
                Return _closed.ToList()
            End SyncLock
        End Get
    End Property

    Private Sub CloseForms(state As Object)
        SyncLock _closed
            For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                If Not _known.Contains(form) AndAlso form.IsHandleCreated AndAlso form.Visible AndAlso _closing(form) Then
                    _known.Add(form)
                    _closed.Add(form.Name & ": " & form.Text)
                    Dim target = form
                    form.BeginInvoke(New Action(Sub() _act(target)))
                End If
            Next
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
