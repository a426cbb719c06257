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

    Public Const Account As String = "TSTDRV1234"
    Public ReadOnly Server As NetSuiteServer

    Public Sub New()
        Server = New NetSuiteServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"))
        Server.Start()
    End Sub

    Public Function Credential(Optional tokenSecret As String = "insight-token-secret", Optional password As String = "Passw0rd!") As NetSuiteWebServiceCredential
        Return New NetSuiteWebServiceCredential(Server.BaseUrl, Server.BaseUrl, "jane.smith@example.com", password, Account, "3",
                                                "insight-consumer-key", "insight-consumer-secret", "insight-token-id", tokenSecret, Nothing)
    End Function

    Public Function Service() As NetSuiteWebService
        Return New NetSuiteWebService(Credential())
    End Function

    Public Function Records(kind As String) As IList(Of XElement)
        Return Server.Records(kind)
    End Function

    Public Shared Function Field(record As XElement, name As String) As String
        Dim attribute = record.Attribute(name)
        If attribute IsNot Nothing Then Return attribute.Value
        Return record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
    End Function

    Public Shared Function RefId(record As XElement, name As String) As String
        Return record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Attribute("internalId")?.Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
