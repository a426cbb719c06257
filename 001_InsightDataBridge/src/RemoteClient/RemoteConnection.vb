' Implements an ADO.NET connection whose work is done by a remote data service reached through a
' WCF channel. Settings are read from a lazily created connection string builder. Open builds the
' channel factory and channel on first use, asks the service to open a provider connection, and
' keeps the id it returns. Close asks the service to close that id and then releases the channel
' and factory. State changes only inside Open and Close, and commands created here are bound to
' this connection.
Imports System.Data.Common

Imports System.ServiceModel

Namespace RemoteClient
Public Class RemoteConnection
  Inherits DbConnection

#Region "Constructors"

  Public Sub New()
  End Sub

  Public Sub New(connectionString As String)
    Me.New()
    Me.ConnectionString = connectionString
  End Sub

#End Region

#Region "Connection Properties and Fields"

  Public Overrides Property ConnectionString() As String
    Get
      Return ConnectionStringBuilder.ConnectionString
    End Get
    Set(value As String)
      ConnectionStringBuilder.ConnectionString = value
    End Set
  End Property

  ''' <summary>
  ''' Database, DataSource and ServerVersion have no remote counterpart here and always return empty
  ''' strings.
  ''' </summary>
  Public Overrides ReadOnly Property Database() As String
    Get
      Return String.Empty
    End Get
  End Property

  Public Overrides ReadOnly Property DataSource() As String
    Get
      Return String.Empty
    End Get
  End Property

  Public Overrides ReadOnly Property ServerVersion() As String
    Get
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' Starts as Closed. Open sets it to Open only after the service returns an id, so a failed Open
  ''' leaves the connection Closed.
  ''' </summary>
  Private _state As ConnectionState = ConnectionState.Closed
  Public Overrides ReadOnly Property State() As ConnectionState
    Get
      Return _state
    End Get
  End Property

  Friend ReadOnly Property ApiKey() As String
    Get
      Return ConnectionStringBuilder.ApiKey
    End Get
  End Property

  ''' <summary>
  ''' Guid.Empty means no remote session is held, and Close skips the service call in that case.
  ''' </summary>
  Private _remoteConnectionId As Guid
  Friend ReadOnly Property RemoteConnectionId() As Guid
    Get
      Return _remoteConnectionId
    End Get
  End Property

  Friend ReadOnly Property Channel() As IRemoteDataService
    Get
      ' The channel is created on first use and released by Close.
      If _channel Is Nothing Then _channel = ChannelFactory.CreateChannel()
      Return _channel
    End Get
  End Property

  Private _channel As IRemoteDataService

  Private ReadOnly Property ChannelFactory() As ChannelFactory(Of IRemoteDataService)
    Get
      ' The factory is built from the endpoint current at first use; Close releases it, so the
      ' next Open uses the ConnectionString current at that time.
      If _channelFactory Is Nothing Then
        Dim binding = New BasicHttpBinding
        Dim endpoint = New EndpointAddress(ConnectionStringBuilder.Endpoint)
        ' An https endpoint switches the binding to transport security. Any other scheme, or an
        ' endpoint with no Uri, keeps the binding's default security mode.
        If Not endpoint.Uri Is Nothing Then
          If endpoint.Uri.Scheme = Uri.UriSchemeHttps Then
            binding.Security.Mode = BasicHttpSecurityMode.Transport
          End If
        End If
        ' The limit is raised to Integer.MaxValue so large result messages are not rejected by the
        ' binding's default size limit.
        binding.MaxReceivedMessageSize = Integer.MaxValue
        _channelFactory = New ChannelFactory(Of IRemoteDataService)(binding, endpoint)
      End If
      Return _channelFactory
    End Get
  End Property

  Private _channelFactory As ChannelFactory(Of IRemoteDataService)

#End Region

#Region "Connection Opening and Closing"

  Private ReadOnly Property ConnectionStringBuilder() As RemoteConnectionStringBuilder
    Get
      If _connectionStringBuilder Is Nothing Then _connectionStringBuilder = New RemoteConnectionStringBuilder
      Return _connectionStringBuilder
    End Get
  End Property

  Private _connectionStringBuilder As RemoteConnectionStringBuilder

  Public Overrides Sub Open()
    If State = ConnectionState.Closed Then
      ' Reading Channel here may build the factory for the first time. A UriFormatException raised
      ' in this step is rethrown as an ApplicationException naming the endpoint, and other
      ' failures propagate unchanged.
      Try
        _remoteConnectionId = Channel.OpenConnection(ApiKey, ConnectionStringBuilder.ProviderAssembly, ConnectionStringBuilder.ProviderType, ConnectionStringBuilder.ProviderConnectionString)
        _state = ConnectionState.Open
      Catch ex As UriFormatException
        Throw New ApplicationException(String.Format("Error connecting to {0}: {1}", ConnectionStringBuilder.Endpoint, ex.Message))
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Calling Close on a connection that is already closed does nothing.
  ''' </summary>
  Public Overrides Sub Close()
    If State <> ConnectionState.Closed Then
      If _remoteConnectionId <> Guid.Empty Then
        Channel.CloseConnection(ApiKey, RemoteConnectionId)
        _remoteConnectionId = Guid.Empty
      End If
      _state = ConnectionState.Closed
      ReleaseChannel()
    End If
  End Sub

  ''' <summary>
  ''' Each communication object is closed gracefully, but a CommunicationException or
  ''' TimeoutException leads to Abort so its resources are still freed. Both fields are then cleared
  ''' so the next use recreates them.
  ''' </summary>
  Private Sub ReleaseChannel()
    If _channel IsNot Nothing Then
      Dim communicationObject = TryCast(_channel, ICommunicationObject)
      If communicationObject IsNot Nothing Then
        Try
          communicationObject.Close()
        Catch ex As CommunicationException
          communicationObject.Abort()
        Catch ex As TimeoutException
          communicationObject.Abort()
        End Try
      End If
      _channel = Nothing
    End If
    If _channelFactory IsNot Nothing Then
      Try
        _channelFactory.Close()
      Catch ex As CommunicationException
        _channelFactory.Abort()
      Catch ex As TimeoutException
        _channelFactory.Abort()
      End Try
      _channelFactory = Nothing
    End If
  End Sub

  ''' <summary>
  ''' ReleaseChannel runs in Finally so the channel and factory are freed even if the remote
  ''' CloseConnection call throws. When Close already released them, this second call finds both
  ''' fields empty and does nothing.
  ''' </summary>
  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      Try
        Close()
      Finally
        ReleaseChannel()
      End Try
    End If
    MyBase.Dispose(disposing)
  End Sub

  ''' <summary>
  ''' Switching databases is not supported and throws InvalidOperationException.
  ''' </summary>
  Public Overrides Sub ChangeDatabase(databaseName As String)
    Throw New InvalidOperationException()
  End Sub

#End Region

#Region "Create"

  ''' <summary>
  ''' The new command has no text yet and is bound to this connection. CreateDbCommand forwards
  ''' here, so callers of the base class also get a RemoteCommand.
  ''' </summary>
  Public Function CreateCommand() As RemoteCommand
    Return New RemoteCommand(Nothing, Me)
  End Function

  ''' <summary>
  ''' Transactions are not supported; requesting one throws InvalidOperationException.
  ''' </summary>
  Protected Overrides Function BeginDbTransaction(isolationLevel As System.Data.IsolationLevel) As System.Data.Common.DbTransaction
    Throw New InvalidOperationException()
  End Function

  Protected Overrides Function CreateDbCommand() As System.Data.Common.DbCommand
    Return CreateCommand()
  End Function

#End Region

End Class
End Namespace
