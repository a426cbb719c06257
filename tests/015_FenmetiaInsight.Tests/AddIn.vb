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

    Friend Const ProvidersXml As String = "<RootInfo>
  <DataProviders>
    <DataProvider Name=""PostgreSQL"" Description=""PostgreSQL"" Type=""Npgsql.NpgsqlConnection"" Assembly=""Npgsql""
                  ConnectionString=""Host=@Server;Database=@Database;Username=@UserName;Password=@Password"" ParameterPrefix=""@"" />
  </DataProviders>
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
        Dim con = Path.Combine(folder, "Insight.con")
        File.WriteAllText(con, connectionsXml)
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", con)
        RegistryManager.SetValue("ConfigPath", Path.Combine(folder, "Config"))
        RegistryManager.SetValue("MenuFile", Nothing)
        RegistryManager.SetValue("FeatureFile", Nothing)
        Return con
    End Function

End Class

''' <summary>
''' Closes every form that opens while it is alive, from a timer of the test's thread (which also
''' ticks inside a modal form's message loop), and keeps their titles.
''' </summary>
Friend NotInheritable Class DialogGuard
    Implements IDisposable

    Private ReadOnly _known As HashSet(Of Form)
    Private ReadOnly _timer As New Timer With {.Interval = 200}
    Private ReadOnly _closing As Func(Of Form, Boolean)

    Friend ReadOnly Property Closed As New List(Of String)

    ''' <param name="closing">Which open forms to close (all by default).</param>
    Friend Sub New(Optional closing As Func(Of Form, Boolean) = Nothing)
        _closing = If(closing, Function(f) True)
        _known = New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        AddHandler _timer.Tick, AddressOf CloseForms
        _timer.Start()
    End Sub

    Private Sub CloseForms(sender As Object, e As EventArgs)
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not _known.Contains(form) AndAlso form.Visible AndAlso _closing(form) Then
                Closed.Add(form.Name & ": " & form.Text)
                form.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
