Imports System.IO
Imports System.Threading
Imports Fenmetia.Insight.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Licence managers the connections' data providers name (test doubles).</summary>
Public Class CountingLicenseManager
    Implements ILicenseManager

    ''' <summary>
    ''' These fields are Shared because the checker builds the manager from the type name in the
    ''' providers file, so tests can set and read its state only here. The constructor resets
    ''' UserCount and Ended; Begun is never reset.
    ''' </summary>
    Public Shared UserCount As Integer
    Public Shared Begun As Integer
    Public Shared Ended As Integer

    Public Sub BeginSession(sessionInfo As LicenseSessionInfo) Implements ILicenseManager.BeginSession
        ' Interlocked keeps each increment even if calls overlap.
        Interlocked.Increment(Begun)
    End Sub

    Public Sub EndSession() Implements ILicenseManager.EndSession
        Interlocked.Increment(Ended)
    End Sub

    ''' <summary>
    ''' This is the count the checker compares with the licence's MaxUserCount of 2.
    ''' </summary>
    Public Function GetUserCount() As Integer Implements ILicenseManager.GetUserCount
        Return UserCount
    End Function
End Class

''' <summary>
''' This manager fails both on beginning a session and on every user count, so both the start and
''' the tick have an error to keep and to report.
''' </summary>
Public Class RefusingLicenseManager
    Implements ILicenseManager

    Public Sub BeginSession(sessionInfo As LicenseSessionInfo) Implements ILicenseManager.BeginSession
        Throw New InsightException("Session refused")
    End Sub

    Public Sub EndSession() Implements ILicenseManager.EndSession
    End Sub

    Public Function GetUserCount() As Integer Implements ILicenseManager.GetUserCount
        Throw New InsightException("No session")
    End Function
End Class

Public Class LicenseCheckerTests
    Implements IDisposable

    ''' <summary>
    ''' Both providers load their managers from the test assembly by assembly and type name, so
    ''' these names have to resolve to the classes above.
    ''' </summary>
    Private Const ProvidersXml As String = "<RootInfo><DataProviders>
  <DataProvider Name=""Counting"" Type=""System.Data.Odbc.OdbcConnection"" Assembly=""System.Data""
                LicenseManagerAssembly=""Fenmetia.Insight.LicenseChecker.Tests"" LicenseManagerType=""Fenmetia.Insight.Tests.CountingLicenseManager"" />
  <DataProvider Name=""Refusing"" Type=""System.Data.Odbc.OdbcConnection"" Assembly=""System.Data""
                LicenseManagerAssembly=""Fenmetia.Insight.LicenseChecker.Tests"" LicenseManagerType=""Fenmetia.Insight.Tests.RefusingLicenseManager"" />
</DataProviders></RootInfo>"
    ''' <summary>
    ''' Connection 1 uses the counting manager and connection 2 the refusing one. The Main licence
    ''' allows two users.
    ''' </summary>
    Private Const ConnectionsXml As String = "<RootInfo>
  <Connections>
    <Connection ConnectionNo=""1"" DataProviderName=""Counting"" Description=""Counted"" />
    <Connection ConnectionNo=""2"" DataProviderName=""Refusing"" Description=""Refused"" />
  </Connections>
  <Licenses><License Name=""Main"" MaxUserCount=""2"" /></Licenses>
</RootInfo>"

    Private ReadOnly _checker As New LicenseChecker()
    Private ReadOnly _errors As New List(Of Exception)
    Private ReadOnly _reported As New ManualResetEvent(False)

    ''' <summary>The data providers, loaded once as the add-in loads its providers file.</summary>
    Shared Sub New()
        ' Loaded once in the shared constructor, as the add-in loads its providers file.
        Dim providers = Path.Combine(Path.GetTempPath(), "LicenseCheckerTests", Guid.NewGuid().ToString("N") & ".xml")
        Directory.CreateDirectory(Path.GetDirectoryName(providers))
        File.WriteAllText(providers, ProvidersXml)
        ConfigurationManager.Instance.LoadFile(New ConfigurationFile(providers))
    End Sub

    Public Sub New()
        Dim folder = Path.Combine(Path.GetTempPath(), "LicenseCheckerTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Insight.con"), ConnectionsXml)
        ' The connection file, loaded through the checker's own reload.
        HelperFunctions.ConnectionFilePath = Path.Combine(folder, "Insight.con")
        ' The reload must succeed before LoadFromConfigurationManager builds the connections.
        Assert.True(HelperFunctions.ReloadConnectionFile())
        ConnectionManager.LoadFromConfigurationManager()
        ' What the add-in sets at its start.
        Globals.ApplicationInformation = New ApplicationInfo(New Version(1, 2, 3, 4), "64-bit", Nothing, "", Nothing)
        ' The counters are shared, so they are reset for each test; the previous test's manager
        ' left them set.
        CountingLicenseManager.UserCount = 0
        CountingLicenseManager.Ended = 0
        AddHandler LicenseChecker.LicenseCheckError, AddressOf Reported
    End Sub

    Private Sub Reported(e As LicenseErrorEventArgs)
        SyncLock _errors
            _errors.Add(e.Exception)
        End SyncLock
        _reported.Set()
    End Sub

    ''' <summary>
    ''' Starts the numbered connection and requires it to be started before the test goes on.
    ''' </summary>
    Private Function Start(connectionNo As Integer) As Connection
        Dim connection = ConnectionManager.GetConnection(connectionNo)
        _checker.Start(connection)
        Assert.True(_checker.IsStarted(connection))
        Return connection
    End Function

    <Fact>
    Public Sub TickWithinTheLicenceReportsNothing()
        ' Two users against a licence for two stay within it, so no report arrives within a second
        ' and no error is kept.
        CountingLicenseManager.UserCount = 2
        Dim connection = Start(1)

        Assert.False(_reported.WaitOne(1000))
        Assert.Null(_checker.GetLastError(connection))
    End Sub

    <Fact>
    Public Sub TickReportsMoreUsersThanTheLicenceAllows()
        ' Three users exceed the licence for two. The tick reports the licensing message wrapped
        ' as the inner exception.
        CountingLicenseManager.UserCount = 3
        Start(1)

        Assert.True(_reported.WaitOne(5000))
        Assert.Equal(ResourceHelper.GetString("Messages\Licensing", "Max_Licenses_Exceeded"), _errors.Single().InnerException.Message)
    End Sub

    <Fact>
    Public Sub RefusedSessionIsKeptAndReportedByTheTick()
        ' The refused begin is kept at once as the connection's last error, and the next tick
        ' raises it again through the event.
        Dim connection = Start(2)

        Assert.Equal("Session refused", _checker.GetLastError(connection).Message)
        Assert.True(_reported.WaitOne(5000))
        Assert.Equal("Session refused", _errors.Single().InnerException.Message)
    End Sub

    <Fact>
    Public Sub ClosingEndsTheSessionsAndTheChecks()
        Dim connection = Start(1)

        ' Terminating calls EndSession once for the single session begun and stops the checks, so
        ' the connection is no longer started.
        _checker.Terminate(True)

        Assert.Equal(1, CountingLicenseManager.Ended)
        Assert.False(_checker.IsStarted(connection))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler LicenseChecker.LicenseCheckError, AddressOf Reported
        ' Terminates again for tests that did not call Terminate themselves.
        _checker.Terminate(True)
        ' A tick already due still runs once (it does not re-arm): let it pass before the next test.
        Thread.Sleep(200)
    End Sub
End Class
