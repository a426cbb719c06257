Imports System.IO
Imports NetSuiteStandIn

' One test at a time: NetSuiteWebService holds a process-wide Login semaphore.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A NetSuite stand-in on a loopback port, seeded from stubs/NetSuite/seed.xml, and the program's
''' own NetSuiteWebService pointed at it through a connection's settings.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' The account id that every credential sends. WebServiceTests compares the returned CompanyId
    ''' with it.
    ''' </summary>
    Public Const Account As String = "TSTDRV1234"
    Public ReadOnly Server As NetSuiteServer

    Public Sub New()
        ' seed.xml is read from the test assembly's output folder.
        Server = New NetSuiteServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"))
        ' The server has to be started before Credential is built, since Credential uses its
        ' BaseUrl.
        Server.Start()
    End Sub

    ''' <summary>
    ''' The optional arguments let a test swap in a wrong token secret or password to get a refusal.
    ''' The defaults are the values the server accepts.
    ''' </summary>
    Public Function Credential(Optional tokenSecret As String = "insight-token-secret", Optional password As String = "Passw0rd!") As NetSuiteWebServiceCredential
        ' BaseUrl fills both URL slots, so every call goes to the local server. The "3" comes back
        ' as RoleId 3 from GetTokenInfo.
        Return New NetSuiteWebServiceCredential(Server.BaseUrl, Server.BaseUrl, "jane.smith@example.com", password, Account, "3",
                                                "insight-consumer-key", "insight-consumer-secret", "insight-token-id", tokenSecret, Nothing)
    End Function

    Public Function Service() As NetSuiteWebService
        ' Each call builds a new service with the default credential.
        Return New NetSuiteWebService(Credential())
    End Function

    Public Function Records(kind As String) As IList(Of XElement)
        Return Server.Records(kind)
    End Function

    ''' <summary>
    ''' An attribute with the name wins. Otherwise the first child element with that local name is
    ''' used, whatever its namespace. Nothing comes back when neither exists.
    ''' </summary>
    Public Shared Function Field(record As XElement, name As String) As String
        Dim attribute = record.Attribute(name)
        If attribute IsNot Nothing Then Return attribute.Value
        Return record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
    End Function

    Public Shared Function RefId(record As XElement, name As String) As String
        ' Reads the internalId attribute of a reference child element. The null-conditional
        ' operators give Nothing when the child or the attribute is missing.
        Return record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Attribute("internalId")?.Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the server. Each test owns its StandIn through Using.
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' The SuiteAnalytics Connect stand-in: stubs/NetSuite/suiteanalytics.sql loaded into the local
''' PostgreSQL database over psqlODBC, as the budget upload reads customers and jobs.
''' </summary>
Public NotInheritable Class SuiteAnalytics
    ''' <summary>
    ''' ConnSettings sets search_path, so the upload's queries find their tables in the
    ''' suiteanalytics schema without qualifying them.
    ''' </summary>
    Public Const ConnectionString As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=insight;Uid=insight;Pwd=insight;ConnSettings=SET search_path TO suiteanalytics"

    Public Shared Sub Load()
        Dim script = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "suiteanalytics.sql"))
        ' Whole lines starting with "--" are dropped before the text is split on ";", so the
        ' script's comments never reach the database as statements.
        Dim statements = String.Join(vbLf, script.Split({vbLf}, StringSplitOptions.None).Where(Function(l) Not l.TrimStart().StartsWith("--"))).Split(";"c)
        ' The search_path setting is removed, so the script runs on the database's default search
        ' path.
        Using connection As New Data.Odbc.OdbcConnection(ConnectionString.Replace("ConnSettings=SET search_path TO suiteanalytics", ""))
            connection.Open()
            ' Blank pieces, such as the text after the last ";", are skipped.
            For Each statement In statements.Where(Function(s) Not String.IsNullOrWhiteSpace(s))
                Using command As New Data.Odbc.OdbcCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Class
