Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Configuration
Imports System.Threading
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The License Manager as it runs: its tray form on a UI thread, started with a connection file,
''' hosting the Credentials and Licensing services at the endpoints of its configuration.
''' </summary>
Public NotInheritable Class LicenseManagerFixture
    Implements IDisposable

    ''' <summary>
    ''' The provider file names RefusingLicenseManager, declared below in this test assembly, as the
    ''' licence manager of the "Local" provider, so beginning a session on a connection of that
    ''' provider throws from test code.
    ''' </summary>
    Private Const ProvidersXml As String = "<RootInfo><DataProviders>
  <DataProvider Name=""Local"" Description=""Local"" Type=""System.Data.Odbc.OdbcConnection"" Assembly=""System.Data""
                LicenseManagerAssembly=""Fenmetia.Insight.LicenseManager.Tests"" LicenseManagerType=""Fenmetia.Insight.Tests.RefusingLicenseManager"" />
</DataProviders></RootInfo>"
    ''' <summary>
    ''' Only connection 1 is listed, and only it is used through ConnectionManager and the licensing
    ''' service; the credentials tests use numbers (4, 5, 6, 99) that are not listed here.
    ''' </summary>
    Private Const ConnectionsXml As String = "<RootInfo><Connections>
  <Connection ConnectionNo=""1"" DataProviderName=""Local"" Description=""Sample"" />
</Connections></RootInfo>"

    Public ReadOnly Form As CredentialsPrompt

    Public Sub New()
        ' A new GUID-named folder for each fixture keeps the files of one run apart from those of
        ' another.
        Dim folder = Path.Combine(Path.GetTempPath(), "LicenseManagerTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Providers.xml"), ProvidersXml)
        File.WriteAllText(Path.Combine(folder, "Insight.con"), ConnectionsXml)
        ' The registry values and ConnectionFilePath point at the two files just written, and they
        ' are set before the UI thread is started below.
        RegistryManager.SetValue("ProviderFile", Path.Combine(folder, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", Path.Combine(folder, "Insight.con"))
        HelperFunctions.ConnectionFilePath = Path.Combine(folder, "Insight.con")

        ' The form's Load handler sets this event, so the constructor goes on only once the
        ' message loop is running and the form has loaded.
        Dim loaded As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 Dim f As New CredentialsPrompt()
                                 AddHandler f.Load, Sub() loaded.Set()
                                 Application.Run(f)
                             End Sub)
        ' Windows Forms needs a single-threaded apartment; a background thread lets the process
        ' end even while the message loop still runs.
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ' Waits at most 30 seconds for Load; on timeout the fixture fails, and so does every test
        ' that uses it.
        Assert.True(loaded.WaitOne(30000))
        Form = CredentialsPrompt.Instance
    End Sub

    ''' <summary>A client of a hosted service, at the address the program's configuration names.</summary>
    Public Function Connect(Of T)(serviceName As String) As T
        ' Reads the first endpoint of the named service from this process's
        ' system.serviceModel/services section, so the client calls the address the hosted service
        ' listens on.
        Dim services = CType(Global.System.Configuration.ConfigurationManager.GetSection("system.serviceModel/services"), ServicesSection)
        Dim endpoint = services.Services(serviceName).Endpoints(0)
        ' The client's default BasicHttpBinding has to agree with the binding of the hosted
        ' endpoint.
        Dim factory As New ChannelFactory(Of T)(New BasicHttpBinding(), New EndpointAddress(endpoint.Address))
        Return factory.CreateChannel()
    End Function

    ''' <summary>Answers the prompt for a connection on the form's thread once it shows.</summary>
    Public Sub Answer(connectionNo As Integer, userName As String, password As String, ok As Boolean)
        ' Polls for up to 20 seconds, running each check on the form's thread through Invoke; the
        ' prompt counts as shown when it is showing, not minimised, and its label contains the
        ' connection number.
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        Do Until CBool(Form.Invoke(Function() Form.IsShowing AndAlso Form.WindowState = FormWindowState.Normal AndAlso
                                               Form.Controls("CredentialsPromptLabel").Text.Contains(CStr(connectionNo))))
            Assert.True(DateTime.UtcNow < deadline, "The prompt did not show.")
            Thread.Sleep(20)
        Loop
        ' Both boxes are filled and the button is clicked in one Invoke, so the click sees the
        ' text just typed.
        Form.Invoke(Sub()
                        Form.Controls("UserNameTextBox").Text = userName
                        Form.Controls("PasswordTextBox").Text = password
                        CType(Form.Controls(If(ok, "OKButton", "CancelButton")), Button).PerformClick()
                    End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form on its own thread ends Application.Run and with it the UI thread's
        ' loop.
        Form.Invoke(Sub() Form.Close())
    End Sub
End Class

''' <summary>A licence manager that refuses every session (the connection's provider names it).</summary>
Public Class RefusingLicenseManager
    Implements ILicenseManager

    Public Sub BeginSession(sessionInfo As LicenseSessionInfo) Implements ILicenseManager.BeginSession
        ' The connection number goes into the message; LicenceIsRefusedWhenTheSessionIsRefused
        ' looks for "Licence refused for 1" in the fault it receives.
        Throw New InsightException("Licence refused for " & sessionInfo.Connection.ConnectionNo)
    End Sub

    Public Sub EndSession() Implements ILicenseManager.EndSession
    End Sub

    Public Function GetUserCount() As Integer Implements ILicenseManager.GetUserCount
        Throw New InsightException("Licence refused")
    End Function
End Class

Public Class LicenseManagerTests
    Implements IClassFixture(Of LicenseManagerFixture)

    Private ReadOnly _manager As LicenseManagerFixture
    Private ReadOnly _credentials As ICredentialsService

    ''' <summary>
    ''' The fixture is created once for the class through IClassFixture, but this constructor runs
    ''' before each test.
    ''' </summary>
    Public Sub New(manager As LicenseManagerFixture)
        _manager = manager
        _credentials = manager.Connect(Of ICredentialsService)("Fenmetia.Insight.CredentialsService")
        ' The services open on a pool thread while the form starts.
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        ' Retries until one call gets through; after a CommunicationException a new channel is
        ' made, since a faulted WCF channel cannot be used again. Once the deadline passes, the
        ' When filter is false and the exception escapes.
        Do
            Try
                ' The probe passes False, which, as the tests use it, returns at once without
                ' waiting on the prompt.
                _credentials.GetCredentials(99, False)
                Exit Do
            Catch ex As CommunicationException When DateTime.UtcNow < deadline
                _credentials = manager.Connect(Of ICredentialsService)("Fenmetia.Insight.CredentialsService")
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    <Fact>
    Public Sub CredentialsArePromptedForOnceAndHandedOutPerConnection()
        ' Run on a pool thread because the call waits until the prompt is answered, and the test
        ' thread answers it.
        Dim asked = Task.Run(Function() _credentials.GetCredentials(4, True))
        _manager.Answer(4, "jane", "s3cret", ok:=True)
        Dim given = asked.Result

        Assert.Equal("jane", given.UserName)
        ' The password comes back encrypted: it differs from the typed text, and
        ' Encryption.DecryptString gives that text back.
        Assert.NotEqual("s3cret", given.Password)
        Assert.Equal("s3cret", Encryption.DecryptString(given.Password))
        ' Kept for connection 4 only: no second prompt, and nothing for another connection.
        Assert.Equal("jane", _credentials.GetCredentials(4).UserName)
        Assert.Null(_credentials.GetCredentials(5, False))

        ' Setting Nothing drops the credentials kept for connection 4.
        _credentials.SetCredentials(4, Nothing)
        Assert.Null(_credentials.GetCredentials(4, False))
    End Sub

    <Fact>
    Public Sub ConnectionManagerGetsTheCredentialsTypedIntoThePrompt()
        Dim connection = ConnectionManager.GetConnection(1)
        Dim asked = Task.Run(Function() ConnectionManager.GetUserName(connection))
        _manager.Answer(1, "ann", "pw1", ok:=True)

        Assert.Equal("ann", asked.Result)
        ' ConnectionManager gives the password as typed, while the service handed it out
        ' encrypted.
        Assert.Equal("pw1", ConnectionManager.GetPassword(connection))
    End Sub

    <Fact>
    Public Sub CancelledPromptGivesNoCredentialsAndKeepsNone()
        Dim asked = Task.Run(Function() _credentials.GetCredentials(6, True))
        _manager.Answer(6, "joe", "pw", ok:=False)

        ' Cancel makes the waiting call return Nothing and keeps nothing for connection 6.
        Assert.Null(asked.Result)
        Assert.Null(_credentials.GetCredentials(6, False))
    End Sub

    <Fact>
    Public Sub LicenceIsRefusedWhenTheSessionIsRefused()
        Dim licensing = _manager.Connect(Of ILicenceService)("Fenmetia.Insight.LicenceService")

        ' The session starts in the background: its refusal comes on a later Check.
        Dim refused As Exception = Nothing
        ' Calls Check(1) every 50 ms for up to 20 seconds until it throws; if it never throws,
        ' refused stays Nothing and Assert.IsType fails.
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        Do While refused Is Nothing AndAlso DateTime.UtcNow < deadline
            refused = Record.Exception(Sub() licensing.Check(1))
            If refused Is Nothing Then Thread.Sleep(50)
        Loop

        ' A service exception reaches a WCF client as FaultException(Of ExceptionDetail) only when
        ' the service includes exception details in faults; Detail.Message carries the licence
        ' manager's text.
        Dim fault = Assert.IsType(Of FaultException(Of ExceptionDetail))(refused)
        Assert.Contains("Licence refused for 1", fault.Detail.Message)
    End Sub
End Class
