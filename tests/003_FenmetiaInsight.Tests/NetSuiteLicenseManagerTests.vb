Imports System.IO
Imports System.Threading
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.NetSuite
Imports Fenmetia.Insight.NetSuite.WebServices
Imports NetSuiteStandIn

' One test at a time: the licence checker's state is shared, and NetSuiteWebService holds a
' process-wide Login semaphore.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A NetSuite connection whose data provider names the NetSuite licence manager, as 014's ribbon
''' hands it to 004's LicenseChecker once the add-in is activated, against the NetSuite stand-in.
''' </summary>
Public Class NetSuiteLicenseManagerTests
    Implements IDisposable

    Private Const Account As String = "TSTDRV1234"
    Private Const UserName As String = "jane.smith@example.com"
    Private Const Password As String = "Passw0rd!"
    ''' <summary>
    ''' The connection file and AddSession use the same account and login, so the other sessions and
    ''' the checker's own are written under one user. Sessions is the record type's name, which is
    ''' used for lookup.
    ''' </summary>
    Private Const Sessions As String = "Solution 7 Sessions"

    ''' <summary>
    ''' Each test starts its own server from seed.xml. The tests read what was written through the
    ''' server's Records.
    ''' </summary>
    Private ReadOnly _server As NetSuiteServer
    ''' <summary>
    ''' xUnit builds a new class instance per test, so every test gets a fresh checker.
    ''' </summary>
    Private ReadOnly _checker As New LicenseChecker()
    Private ReadOnly _connection As Connection
    Private ReadOnly _errors As New List(Of Exception)
    ''' <summary>
    ''' Set on each report so that a test can wait for the first one with a timeout.
    ''' </summary>
    Private ReadOnly _reported As New ManualResetEvent(False)

    ''' <summary>The NetSuite data provider, loaded once as the add-in loads its providers file.</summary>
    Shared Sub New()
        ' A unique temp path, loaded in the shared constructor, so the provider and its licence
        ' manager are known once for every test in the class.
        Dim providers = Path.Combine(Path.GetTempPath(), "NetSuiteLicenseManagerTests", Guid.NewGuid().ToString("N") & ".xml")
        Directory.CreateDirectory(Path.GetDirectoryName(providers))
        File.WriteAllText(providers,
            <RootInfo><DataProviders>
                <DataProvider Name="NetSuite" Type="System.Data.Odbc.OdbcConnection" Assembly="System.Data" ParameterPrefix="?"
                    LicenseManagerAssembly="Fenmetia.Insight.NetSuiteLicenseManager" LicenseManagerType="Fenmetia.Insight.NetSuiteLicenseManager">
                    <Parameters>
                        <Parameter Name="NetSuiteWebServiceUrl"/><Parameter Name="NetSuiteUrl"/><Parameter Name="NetSuiteAccountNo"/><Parameter Name="NetSuiteRoleId"/>
                        <Parameter Name="NetSuiteConsumerKey"/><Parameter Name="NetSuiteConsumerSecret"/><Parameter Name="NetSuiteTokenId"/><Parameter Name="NetSuiteTokenSecret"/>
                    </Parameters>
                </DataProvider>
            </DataProviders></RootInfo>.ToString())
        ConfigurationManager.Instance.LoadFile(New ConfigurationFile(providers))
    End Sub

    Public Sub New()
        ' A fresh server per test keeps one test's session records out of the next.
        _server = New NetSuiteServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"))
        _server.Start()

        Dim folder = Path.Combine(Path.GetTempPath(), "NetSuiteLicenseManagerTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Connection 1 gets every parameter as a default that points at this server, and the Main
        ' licence allows at most two users.
        File.WriteAllText(Path.Combine(folder, "Insight.con"),
            <RootInfo>
                <Connections>
                    <Connection ConnectionNo="1" DataProviderName="NetSuite" Description="NetSuite">
                        <Parameters>
                            <Parameter Name="NetSuiteWebServiceUrl" DefaultValue=<%= _server.BaseUrl %>/>
                            <Parameter Name="NetSuiteUrl" DefaultValue=<%= _server.BaseUrl %>/>
                            <Parameter Name="NetSuiteAccountNo" DefaultValue=<%= Account %>/>
                            <Parameter Name="NetSuiteRoleId" DefaultValue="3"/>
                            <Parameter Name="NetSuiteConsumerKey" DefaultValue="insight-consumer-key"/>
                            <Parameter Name="NetSuiteConsumerSecret" DefaultValue="insight-consumer-secret"/>
                            <Parameter Name="NetSuiteTokenId" DefaultValue="insight-token-id"/>
                            <Parameter Name="NetSuiteTokenSecret" DefaultValue="insight-token-secret"/>
                        </Parameters>
                    </Connection>
                </Connections>
                <Licenses><License Name="Main" MaxUserCount="2"/></Licenses>
            </RootInfo>.ToString())
        ' The path has to be set before ReloadConnectionFile reads it.
        HelperFunctions.ConnectionFilePath = Path.Combine(folder, "Insight.con")

        ' What the add-in has set up by the time it starts the checker: Excel, its own version, the
        ' configuration and the user's credentials.
        ExcelProviders.Application = New ExcelDnaCOMProvider.Application(CreateObject("Excel.Application"), True)
        Globals.ApplicationInformation = New ApplicationInfo(New Version(1, 2, 3, 4), "64-bit", Nothing, "", Nothing)
        Assert.True(HelperFunctions.ReloadConnectionFile())
        ConnectionManager.LoadFromConfigurationManager()
        _connection = ConnectionManager.GetConnection(1)
        ' The password is handed to SetCredentials in its encrypted form.
        ConnectionManager.SetCredentials(_connection, UserName, Encryption.EncryptString(Password), True)

        ' The event is Shared, so Dispose removes the handler. Otherwise this instance would go on
        ' collecting the errors of later tests.
        AddHandler LicenseChecker.LicenseCheckError, AddressOf Reported
    End Sub

    Private Sub Reported(e As LicenseErrorEventArgs)
        ' Each exception is added under a lock, and then the event is set so that a waiting test
        ' wakes.
        SyncLock _errors
            _errors.Add(e.Exception)
        End SyncLock
        _reported.Set()
    End Sub

    ''' <summary>Another session's record, written as that session's licence manager (or the bundle) left it.</summary>
    Private Sub AddSession(user As String, loggedIn As String, lastActivity As Date)
        ' A separate login with the same credentials and token values as the connection. It is
        ' used only to write one record and is then logged out.
        Dim service As New NetSuiteWebService(New NetSuiteWebServiceCredential(_server.BaseUrl, _server.BaseUrl, UserName, Password, Account, "3",
                                              "insight-consumer-key", "insight-consumer-secret", "insight-token-id", "insight-token-secret", Nothing))
        service.Login()
        Try
            ' The custom record type is looked up on the server by its name, then filled in as
            ' another session would leave it.
            Dim record = SuiteTalkFactory.NewCustomRecord(NetSuiteCustomizations.GetCustomization(service, Sessions))
            record.name = user
            ' The external id joins the user name with a new GUID, so several records for one user
            ' still have distinct ids.
            record.externalId = user & "_" & Guid.NewGuid().ToString("N")
            record.FieldOfType(Of StringCustomFieldRef)("custrecord_s7sessions_isloggedin").value = loggedIn
            record.FieldOfType(Of DateCustomFieldRef)("custrecord_s7sessions_lastactivityat").value = lastActivity
            Assert.True(service.Add(record).status.isSuccess)
        Finally
            service.Logout()
        End Try
    End Sub

    Private Function SessionRecords() As List(Of XElement)
        ' Only CustomRecord entries whose recType child carries internalId "2" count as session
        ' records.
        Return _server.Records("CustomRecord").Where(Function(r) r.Elements().Any(Function(e) e.Name.LocalName = "recType" AndAlso CStr(e.Attribute("internalId")) = "2")).ToList()
    End Function

    Private Shared Function Name(record As XElement) As String
        ' Elements are matched by local name, so the namespace of the stored XML does not matter.
        ' First throws on a record that has no name.
        Return record.Elements().First(Function(e) e.Name.LocalName = "name").Value
    End Function

    Private Shared Function CustomField(record As XElement, scriptId As String) As String
        ' Takes the first descendant whose scriptId matches and returns the text of its value
        ' child. It returns Nothing when either is missing, which the tests read as an unset
        ' field.
        Dim field = record.Descendants().FirstOrDefault(Function(e) CStr(e.Attribute("scriptId")) = scriptId)
        Return field?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "value")?.Value
    End Function

    Private Sub Start()
        ' The connection must come out started and without an error, so a failure here points at
        ' beginning the session rather than at the later checks.
        _checker.Start(_connection)
        Assert.True(_checker.IsStarted(_connection))
        Assert.Null(_checker.GetLastError(_connection))
    End Sub

    <Fact>
    Public Sub SessionBeginsAsItsOwnRecord()
        AddSession("bob", "Yes", Now)
        Start()

        ' The checker's own record is found by its externalId, which equals the UniqueId of a
        ' LicenseSessionInfo built for the same connection with an empty second argument.
        Dim own = SessionRecords().Single(Function(r) CStr(r.Attribute("externalId")) = New LicenseSessionInfo(_connection, "").UniqueId)
        Assert.Equal(UserName, Name(own))
        Assert.Equal("1.2.3.4", CustomField(own, "custrecord_s7sessions_applicationversion"))
        Assert.Null(CustomField(own, "custrecord_s7sessions_lastlogoutat"))
        ' Two users within a licence for two: the first tick reports nothing.
        Assert.False(_reported.WaitOne(2000))
    End Sub

    <Fact>
    Public Sub MoreLoggedInSessionsThanTheLicenceAllowsAreReported()
        AddSession("bob", "Yes", Now)
        AddSession("carol", "Yes", Now)
        AddSession("dave", "Yes", Now)
        ' Three other logged-in sessions plus the checker's own make four users against a licence
        ' for two, so a tick has to report.
        Start()

        Assert.True(_reported.WaitOne(10000))
        ' The reported exception carries the licensing message as its inner exception.
        Assert.Equal(ResourceHelper.GetString("Messages\Licensing", "Max_Licenses_Exceeded"), _errors.First().InnerException.Message)
    End Sub

    <Fact>
    Public Sub StaleSessionsAreRemovedButTheLastOfALoggedOutUser()
        AddSession("bob", "No", Now.AddDays(-2))
        AddSession("bob", "Crashed", Now.AddDays(-1))
        AddSession("carol", "Yes", Now)
        AddSession("carol", "No", Now.AddDays(-3))
        ' Of these four records, the test expects only the logged-in one and the more recent
        ' Crashed one to be left. Both No records, two and three days old, are gone.
        Start()

        ' The checker's own user is left out, and the rest are reduced to name:flag and sorted so
        ' the comparison does not depend on order.
        Dim left = SessionRecords().Where(Function(r) Name(r) <> UserName).
            Select(Function(r) Name(r) & ":" & CustomField(r, "custrecord_s7sessions_isloggedin")).OrderBy(Function(s) s)
        Assert.Equal({"bob:Crashed", "carol:Yes"}, left)
    End Sub

    <Fact>
    Public Sub ClosingEndsTheSession()
        Start()

        ' Ending the session stamps the last-logout field on the checker's own record.
        _checker.Terminate(True)

        Dim own = SessionRecords().Single(Function(r) Name(r) = UserName)
        Assert.NotNull(CustomField(own, "custrecord_s7sessions_lastlogoutat"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler LicenseChecker.LicenseCheckError, AddressOf Reported
        ' Terminates here as well for tests that did not. The short pause lets a tick still under
        ' way finish before the server goes away.
        _checker.Terminate(True)
        Thread.Sleep(200)
        _server.Dispose()
    End Sub
End Class
