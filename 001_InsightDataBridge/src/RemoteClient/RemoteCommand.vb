Imports System.Data.Common

Namespace RemoteClient
''' <summary>
''' A DbCommand for the remote service that can only return a reader. ExecuteNonQuery and
''' ExecuteScalar always throw, so a data adapter's Update cannot run through it.
''' </summary>
Public Class RemoteCommand
  Inherits DbCommand


  ''' <summary>
  ''' Gets or sets the buffer size.
  ''' </summary>
  Public Property BufferSize As Integer

#Region "Constructors"

  ''' <summary>
  ''' Default constructor.
  ''' </summary>
  Public Sub New()
    BufferSize = 1024
  End Sub

  ''' <summary>
  ''' Constructor that specifies a command text.
  ''' </summary>
  ''' <param name="commandText">The command text to associate with this command.</param>
  ''' <param name="connection">A connection to associate with this command.</param>
  Public Sub New(commandText As String, connection As RemoteConnection)
    ' Chaining to the default constructor first gives this overload the same BufferSize of 1024.
    Me.New()
    Me.CommandText = commandText
    ' RemoteConnection.CreateCommand passes Nothing for the text, so CommandText can be Nothing
    ' until it is set.
    Me.Connection = connection
  End Sub

#End Region

#Region "Properties"
  Private _commandText As String
  ''' <summary>
  ''' Returns or sets the label of the back end command to execute.
  ''' </summary>
  Public Overrides Property CommandText() As String
    Get
      Return _commandText
    End Get
    Set(value As String)
      _commandText = value
    End Set
  End Property

  ''' <summary>
  ''' The value is stored only and starts at 0; nothing in this class applies the timeout.
  ''' </summary>
  Private _commandTimeout As Integer
  ''' <summary>
  ''' Gets or sets the number of seconds to wait for the command to execute.
  ''' </summary>
  Public Overrides Property CommandTimeout() As Integer
    Get
      Return _commandTimeout
    End Get
    Set(value As Integer)
      _commandTimeout = value
    End Set
  End Property

  Private _commandType As CommandType
  ''' <summary>
  ''' Gets or sets a value that specifies how to interpret the <see cref="RemoteCommand.CommandText"/>
  ''' </summary>
  Public Overrides Property CommandType() As CommandType
    Get
      Return _commandType
    End Get
    Set(value As CommandType)
      _commandType = value
    End Set
  End Property

  ''' <summary>
  ''' This typed property hides DbCommand.Connection. The base property reaches the same field
  ''' through DbConnection below, so the two always agree.
  ''' </summary>
  Private _connection As RemoteConnection
  ''' <summary>
  ''' The connection to execute the command on.
  ''' </summary>
  Public Property Connection() As RemoteConnection
    Get
      Return _connection
    End Get
    Set(value As RemoteConnection)
      _connection = value
    End Set
  End Property

  Private _designTimeVisible As Boolean
  ''' <summary>
  ''' Gets or sets a value that indicates whether this <see cref="RemoteCommand"/> should be visible in a customized interface control. 
  ''' </summary>
  Public Overrides Property DesignTimeVisible() As Boolean
    Get
      Return _designTimeVisible
    End Get
    Set(value As Boolean)
      _designTimeVisible = value
    End Set
  End Property

  Private _parameters As RemoteParameterCollection
  ''' <summary>
  ''' Gets the parameters for the <see cref="RemoteCommand"/>.
  ''' </summary>
  Public ReadOnly Property Parameters() As RemoteParameterCollection
    Get
      ' The collection is created on first access and kept, so it is never Nothing and the same
      ' instance is returned every time.
      If _parameters Is Nothing Then
        _parameters = New RemoteParameterCollection()
      End If
      Return _parameters
    End Get
  End Property

  ''' <summary>
  ''' The value is stored only; RemoteConnection.BeginDbTransaction always throws, so it cannot
  ''' supply one.
  ''' </summary>
  Private _transaction As DbTransaction

  Private _updatedRowSource As UpdateRowSource
  ''' <summary>
  ''' Gets or sets how command results are applied to the DataRow when used by the Update method of a data adapter. 
  ''' </summary>
  Public Overrides Property UpdatedRowSource() As UpdateRowSource
    Get
      Return _updatedRowSource
    End Get
    Set(value As UpdateRowSource)
      _updatedRowSource = value
    End Set
  End Property
#End Region

#Region "Overriden Properties"
  ''' <summary>
  ''' Gets or sets the <see cref="RemoteConnection"/> used by this <see cref="RemoteCommand"/>.
  ''' </summary>
  Protected Overrides Property DbConnection() As DbConnection
    Get
      Return Connection
    End Get
    Set(value As DbConnection)
      ' A connection that is not a RemoteConnection throws InvalidCastException; Nothing is stored
      ' as Nothing.
      Connection = CType(value, RemoteConnection)
    End Set
  End Property

  ''' <summary>
  ''' Gets the collection of <see cref="RemoteParameter"/> objects. 
  ''' </summary>
  Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
    Get
      ' The base Parameters property reads through here, so it returns the same lazily created
      ' collection.
      Return Parameters
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the <see cref="DbTransaction"/> within which this <see cref="RemoteCommand"/> executes. 
  ''' </summary>
  Protected Overrides Property DbTransaction() As DbTransaction
    Get
      Return _transaction
    End Get
    Set(value As DbTransaction)
      _transaction = value
    End Set
  End Property

#End Region

#Region "Overriden Methods"

  ''' <summary>
  ''' Attempting to cancel is a no-op.
  ''' </summary>
  Public Overrides Sub Cancel()
  End Sub

  ''' <summary>
  ''' Not supported; always throws an <see cref="InvalidOperationException"/>.
  ''' </summary>
  Public Overrides Function ExecuteNonQuery() As Integer
    Throw New InvalidOperationException()
  End Function

  ''' <summary>
  ''' Not supported; always throws an <see cref="InvalidOperationException"/>.
  ''' </summary>
  Public Overrides Function ExecuteScalar() As Object
    Throw New InvalidOperationException()
  End Function

  ''' <summary>
  ''' Prepares the command; does nothing.
  ''' </summary>
  Public Overrides Sub Prepare()
    ' No Prepare or equivalent need be performed.
  End Sub
#End Region

#Region "Create"

  ''' <summary>
  ''' Creates a new instance of a <see cref="RemoteParameter"/> object.
  ''' </summary>
  ''' <returns>A <see cref="RemoteParameter"/> object.</returns>
  Public Function CreateParameter() As RemoteParameter
    Return New RemoteParameter()
  End Function

  ''' <summary>
  ''' Sends the <see cref="RemoteCommand.CommandText"/> to the <see cref="RemoteCommand.Connection"/> and builds a <see cref="RemoteDataReader"/>.
  ''' </summary>
  ''' <returns>A <see cref="RemoteDataReader"/> object.</returns>
  Public Function ExecuteDataReader() As RemoteDataReader
    Return ExecuteDataReader(CommandBehavior.Default)
  End Function

  ''' <summary>
  ''' Sends the <see cref="RemoteCommand.CommandText"/> to the Connection and builds a <see cref="RemoteDataReader"/> using one of the <see cref="CommandBehavior"/> values.
  ''' </summary>
  ''' <param name="behavior">One of the <see cref="CommandBehavior"/> values.</param>
  ''' <returns>A RemoteDataReader object.</returns>
  Public Function ExecuteDataReader(behavior As CommandBehavior) As RemoteDataReader
    ' No check of the connection state or CommandText happens here; the reader receives this
    ' command and the behavior as given.
    Dim reader = New RemoteDataReader(Me, behavior)
    Return reader
  End Function

  ''' <summary>
  ''' Creates a new instance of a <see cref="RemoteParameter"/> object.
  ''' </summary>
  ''' <returns>An <see cref="RemoteParameter"/> object.</returns>
  Protected Overrides Function CreateDbParameter() As DbParameter
    ' The new parameter is not added to Parameters; the caller must add it.
    Return Me.CreateParameter()
  End Function

  ''' <summary>
  ''' Executes the command text and returns a data reader using one of the CommandBehavior values.
  ''' </summary>
  ''' <param name="behavior">One of the CommandBehavior values.</param>
  ''' <returns>A DbDataReader object.</returns>
  Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
    ' IDbCommand.ExecuteReader on a DbCommand lands here, so LoadDataAdapter gets a
    ' RemoteDataReader.
    Return Me.ExecuteDataReader(behavior)
  End Function

#End Region

End Class
End Namespace
