Imports ExcelDna.Integration
Imports Fenmetia.Insight.Interfaces.Excel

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
                _excel.RegisterMacro("ExcelCallBackTest", New Action(AddressOf MenuItems.ExcelCallBackTest))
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

    ''' <summary>
    ''' Writes a providers file and a .con file to a new folder and points the registry at them;
    ''' returns the .con file.
    ''' </summary>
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
