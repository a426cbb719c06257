Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports Insight.DataBridge
Imports Insight.DataBridge.RemoteClient
Imports Npgsql

''' <summary>
''' Starts the self-host (DataBridgeHost.exe with its settings) once on a free loopback port; the
''' service reaches the local database (db/setup.sh) through Npgsql.
''' </summary>
Public Class HostFixture
  Implements IDisposable

  ''' <summary>
  ''' The service URL on a loopback port chosen in the constructor; every test in DataBridgeTests
  ''' reads it through the one fixture instance it is handed.
  ''' </summary>
  Public ReadOnly Address As String
  ''' <summary>
  ''' The host process. Its redirected standard input is how Dispose asks it to stop, and its
  ''' standard output is how the constructor learns that it is listening.
  ''' </summary>
  Private ReadOnly _host As Process

  Public Sub New()
    ' Binding to port 0 lets the operating system pick a free port. The listener is stopped
    ' straight away so that the host can bind the same port number.
    Dim listener As New TcpListener(IPAddress.Loopback, 0)
    listener.Start()
    Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
    listener.Stop()
    Address = String.Format("http://127.0.0.1:{0}/RemoteDataService", port)
    Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataBridgeHost.exe")
    ' The executable runs under mono with the address as its only argument. The path is quoted so
    ' that a base directory with spaces stays one argument. All three streams are redirected, so
    ' none of them reaches the console.
    _host = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & Address) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True})
    ' The host writes its first line once it listens; one that has ended tells why.
    Dim firstLine = _host.StandardOutput.ReadLine()
    ' ReadLine blocks until the host writes a line or closes its output. A process that then ends
    ' within 500 ms failed to start, and the exception carries that line and all of standard
    ' error. A host still running after that is taken as listening.
    If _host.WaitForExit(500) Then Throw New InvalidOperationException(firstLine & _host.StandardError.ReadToEnd())
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' An empty line on the host's input is the stop request. The wait is capped at 10 seconds, and
    ' its result is not checked.
    _host.StandardInput.WriteLine()
    _host.WaitForExit(10000)
  End Sub
End Class

''' <summary>
''' With IClassFixture, xUnit builds one HostFixture for the whole class and disposes it after the
''' last test, so every test talks to the same host process.
''' </summary>
Public Class DataBridgeTests
  Implements IClassFixture(Of HostFixture)

  Private Const ProviderAssembly = "Npgsql"
  Private Const ProviderType = "Npgsql.NpgsqlConnection"
  ''' <summary>
  ''' These names and credentials go as they are to OpenConnection. They name no database; a test
  ''' below shows that naming one the server does not expect is refused.
  ''' </summary>
  Private Const Credentials = "Username=insight;Password=insight"
  Private ReadOnly _address As String

  Public Sub New(fixture As HostFixture)
    _address = fixture.Address
  End Sub

  ''' <summary>
  ''' Each call makes a new channel. MaxReceivedMessageSize is raised from the binding's default
  ''' limit so that pages carrying many rows are not rejected.
  ''' </summary>
  Private Function Channel() As IRemoteDataService
    Return New ChannelFactory(Of IRemoteDataService)(New BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue}, New EndpointAddress(_address)).CreateChannel()
  End Function

  ''' <summary>
  ''' Opens a client connection with the same provider values the direct service calls use and
  ''' returns a command on it. The connection stays open, and callers close it through
  ''' CommandBehavior.CloseConnection.
  ''' </summary>
  Private Function OpenClient(bufferSize As Integer, commandText As String) As RemoteCommand
    Dim builder As New RemoteConnectionStringBuilder With {.ApiKey = "key", .Endpoint = _address, .ProviderAssembly = ProviderAssembly, .ProviderType = ProviderType, .ProviderConnectionString = Credentials}
    Dim connection As New RemoteConnection(builder.ConnectionString)
    connection.Open()
    Dim command = connection.CreateCommand()
    command.CommandText = commandText
    command.BufferSize = bufferSize
    Return command
  End Function

  <Fact>
  Public Sub ServiceRunsAQueryAndPagesThroughTheKeptResult()
    Dim service = Channel()
    Dim connectionId = service.OpenConnection("key", ProviderAssembly, ProviderType, Credentials)
    Dim readerId = service.OpenReader("key", connectionId, "SELECT name FROM customers WHERE region = @region ORDER BY customer_id",
                                      {New RemoteParameter With {.ParameterName = "region", .Value = "North"}})

    ' Asks for up to 5 rows from position 1 of the kept reader. The assertion expects exactly one
    ' name from there on, in customer_id order.
    Dim page = service.ReadData("key", readerId, 1, 5)
    Assert.Equal({"Gamma Inc"}, (From row As DataRow In page.Rows Select CStr(row("name"))).ToArray())

    service.CloseReader("key", readerId)
    ' Once CloseReader has run, the reader id no longer resolves and reading it faults. The same
    ' check follows for the connection id after CloseConnection.
    Assert.ThrowsAny(Of FaultException)(Sub() service.ReadData("key", readerId, 0, 5))
    service.CloseConnection("key", connectionId)
    Assert.ThrowsAny(Of FaultException)(Sub() service.OpenReader("key", connectionId, "SELECT 1", New RemoteParameter() {}))
  End Sub

  <Fact>
  Public Sub ClientReadsAParameterisedQueryAcrossPages()
    Dim command = OpenClient(3, "SELECT customer_id, name FROM customers WHERE balance >= @min ORDER BY customer_id")
    command.Parameters.Add(New RemoteParameter With {.ParameterName = "min", .Value = 0D})
    Dim ids As New List(Of Integer)
    ' CloseConnection ties the connection to the reader: disposing the reader at End Using closes
    ' the connection, which the last assertion checks.
    Using reader = command.ExecuteReader(CommandBehavior.CloseConnection)
      While reader.Read()
        ids.Add(reader.GetInt32(reader.GetOrdinal("customer_id")))
      End While
    End Using
    ' A balance of at least 0 keeps four customers. With a buffer of 3 they arrive over more than
    ' one page, yet the reader yields them as one ordered run.
    Assert.Equal({1, 2, 3, 4}, ids)
    Assert.Equal(ConnectionState.Closed, command.Connection.State)
  End Sub

  <Fact>
  Public Sub NullParameterValueReachesTheServer()
    ' The ::text cast gives the parameter a type even when its value is null. With DBNull the IS
    ' NULL branch holds for every row. count(*) is a bigint, hence GetInt64 and 4L.
    Dim command = OpenClient(10, "SELECT count(*) FROM customers WHERE @region::text IS NULL OR region = @region::text")
    command.Parameters.Add(New RemoteParameter With {.ParameterName = "region", .Value = DBNull.Value})
    Using reader = command.ExecuteReader(CommandBehavior.CloseConnection)
      Assert.True(reader.Read())
      Assert.Equal(4L, reader.GetInt64(0))
    End Using
  End Sub

  <Fact>
  Public Sub ConnectionStringDifferingFromTheServersIsRefused()
    Dim ex = Assert.ThrowsAny(Of FaultException)(
      Sub() Channel().OpenConnection("key", ProviderAssembly, ProviderType, Credentials & ";Database=postgres"))
    ' Adding Database=postgres makes the supplied database differ from the expected one. The fault
    ' text is compared word for word.
    Assert.Equal("Supplied database does not match expected database", ex.Message)
  End Sub

  <Fact>
  Public Sub ConfiguredCustomPropertiesOpenWhenTheClientOmitsOrRepeatsThem()
    ' In this process the service's configured string is set as a deployment's settings file would set it.
    Dim settings = GetType(RemoteDataService).Assembly.GetType("Insight.DataBridge.My.MySettings").GetProperty("Default").GetValue(Nothing)
    ' The settings are reached by reflection because the generated My.MySettings class is Friend
    ' to its assembly. The service then holds a configured string that carries
    ' customproperties=Tenant.
    settings("ConnectionString") = "Data Source=:memory:;customproperties=Tenant"
    Try
      ' The service is created in this process rather than reached through the host, so it sees
      ' the changed setting.
      Dim service As New RemoteDataService
      ' A client string that omits customproperties and one that repeats it must both open and
      ' close without a fault. In-memory SQLite needs no server.
      For Each connectionString In {"Data Source=:memory:", "Data Source=:memory:;customproperties=Tenant"}
        service.CloseConnection("key", service.OpenConnection("key", "Mono.Data.Sqlite", "Mono.Data.Sqlite.SqliteConnection", connectionString))
      Next
    Finally
      ' Reset in Finally so that later tests in this process do not see the changed string.
      settings("ConnectionString") = Nothing
    End Try
  End Sub

  <Fact>
  Public Sub LoadDataAdapterFillsFromStartRecordUpToMaxRecords()
    Using connection As New NpgsqlConnection("Host=127.0.0.1;Database=insight;" & Credentials)
      Dim command As New NpgsqlCommand("SELECT customer_id FROM customers ORDER BY customer_id", connection)
      Dim table As New DataTable
      Using adapter As New LoadDataAdapter(command)
        ' Fill(table, startRecord 1, maxRecords 2) skips the first row and stops after two. Of ids
        ' 1 to 4, only 2 and 3 are loaded, and the count 2 is returned.
        Assert.Equal(2, adapter.Fill(table, 1, 2))
      End Using
      Assert.Equal({2, 3}, (From row As DataRow In table.Rows Select CInt(row(0))).ToArray())
      ' The connection was closed when it was handed to the adapter and is closed again after
      ' Fill.
      Assert.Equal(ConnectionState.Closed, connection.State)
    End Using
  End Sub

  <Fact>
  Public Sub LoadDataAdapterClosesTheConnectionItOpenedWhenTheQueryFails()
    Using connection As New NpgsqlConnection("Host=127.0.0.1;Database=insight;" & Credentials)
      ' The column does not exist, so the query fails after the adapter has opened the connection.
      Dim command As New NpgsqlCommand("SELECT missing_column FROM customers", connection)
      Using adapter As New LoadDataAdapter(command)
        Assert.ThrowsAny(Of Exception)(Function() adapter.Fill(New DataTable))
      End Using
      ' Even after that failure, the connection ends closed.
      Assert.Equal(ConnectionState.Closed, connection.State)
    End Using
  End Sub

End Class
