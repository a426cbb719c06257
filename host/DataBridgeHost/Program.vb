Imports System.Configuration
Imports Insight.DataBridge

''' <summary>
''' Hosts the remote data service as IIS would: one BasicHttpBinding endpoint for
''' <see cref="IRemoteDataService"/>. The address comes from the first argument or the Address app
''' setting, and must be a loopback one.
''' </summary>
Public Module Program

  Public Function Main(args As String()) As Integer
    Dim address = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Address"))
    Using host = Start(address)
      Console.WriteLine("RemoteDataService listening on {0}; press Enter to stop.", address)
      Console.ReadLine()
      host.Close()
    End Using
    Return 0
  End Function

  ''' <summary>
  ''' Opens the service at the given loopback address and returns the open host.
  ''' </summary>
  Public Function Start(address As String) As ServiceHost
    Dim uri As New Uri(address)
    If Not uri.IsLoopback Then Throw New ArgumentException("The service listens on a loopback address only: " & address)
    Dim host As New ServiceHost(GetType(RemoteDataService), uri)
    ' The service's own messages (such as a refused connection string) reach the client.
    Dim debug = host.Description.Behaviors.Find(Of Description.ServiceDebugBehavior)()
    If debug Is Nothing Then
      debug = New Description.ServiceDebugBehavior
      host.Description.Behaviors.Add(debug)
    End If
    debug.IncludeExceptionDetailInFaults = True
    host.AddServiceEndpoint(GetType(IRemoteDataService), New BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue}, "")
    host.Open()
    Return host
  End Function

End Module
