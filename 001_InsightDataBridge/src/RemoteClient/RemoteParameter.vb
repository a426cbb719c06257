Imports System.Data.Common
Imports System.Runtime.Serialization

Namespace RemoteClient
''' <summary>
''' A parameter of a <see cref="RemoteCommand"/>. It crosses to the service with the command, so
''' every public property serialises: Direction and SourceVersion start at valid values (0 is no
''' member of either enum), and DBNull is a known type for a null Value.
''' </summary>
<KnownType(GetType(DBNull))>
Public Class RemoteParameter
  Inherits DbParameter

  Public Sub New()
  End Sub

  ''' <summary>
  ''' DbType starts as String and ResetDbType sets it back to String, so an unset parameter is typed
  ''' as text.
  ''' </summary>
  Private _dbType As DbType = DbType.String
  Public Overrides Property DbType() As DbType
    Get
      Return _dbType
    End Get
    Set(value As DbType)
      _dbType = value
    End Set
  End Property

  Private _direction As ParameterDirection = ParameterDirection.Input
  Public Overrides Property Direction() As ParameterDirection
    Get
      Return _direction
    End Get
    Set(value As ParameterDirection)
      _direction = value
    End Set
  End Property

  ''' <summary>
  ''' False until set; it is only stored, and nothing here checks Value against it.
  ''' </summary>
  Private _isNullable As Boolean
  Public Overrides Property IsNullable() As Boolean
    Get
      Return _isNullable
    End Get
    Set(value As Boolean)
      _isNullable = value
    End Set
  End Property

  ''' <summary>
  ''' Nothing until set; the name is kept exactly as given, with no prefix added or removed.
  ''' </summary>
  Private _parameterName As String
  Public Overrides Property ParameterName() As String
    Get
      Return _parameterName
    End Get
    Set(value As String)
      _parameterName = value
    End Set
  End Property

  ''' <summary>
  ''' 0 until set; Size is stored as given, and nothing here measures Value against it.
  ''' </summary>
  Private _size As Integer
  Public Overrides Property Size() As Integer
    Get
      Return _size
    End Get
    Set(value As Integer)
      _size = value
    End Set
  End Property

  ''' <summary>
  ''' SourceColumn, SourceColumnNullMapping and SourceVersion are only stored here; nothing in this
  ''' class reads them.
  ''' </summary>
  Private _sourceColumn As String
  Public Overrides Property SourceColumn() As String
    Get
      Return _sourceColumn
    End Get
    Set(value As String)
      _sourceColumn = value
    End Set
  End Property

  Private _sourceColumnNullMapping As Boolean
  Public Overrides Property SourceColumnNullMapping() As Boolean
    Get
      Return _sourceColumnNullMapping
    End Get
    Set(value As Boolean)
      _sourceColumnNullMapping = value
    End Set
  End Property

  Private _sourceVersion As DataRowVersion = DataRowVersion.Current
  Public Overrides Property SourceVersion() As DataRowVersion
    Get
      Return _sourceVersion
    End Get
    Set(value As DataRowVersion)
      _sourceVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Stored as given, with no conversion to DbType, so Nothing and DBNull.Value stay distinct
  ''' values.
  ''' </summary>
  Private _value As Object
  Public Overrides Property Value() As Object
    Get
      Return _value
    End Get
    Set(value As Object)
      _value = value
    End Set
  End Property

  Public Overrides Sub ResetDbType()
    ' Uses the same String default as the field initializer, so a reset parameter and a new one
    ' agree.
    _dbType = DbType.String
  End Sub

End Class
End Namespace
