Imports System.Data.Common

Namespace RemoteClient
''' <summary>
''' A forward-only reader over a result the remote data service keeps. The service runs the query
''' once (OpenReader); the rows then come over in pages of <see cref="RemoteCommand.BufferSize"/>
''' (ReadData) until a page comes back short. Close releases the result on the service.
''' </summary>
Public Class RemoteDataReader
  Inherits DbDataReader

  ''' <summary>
  ''' The command supplies the connection, CommandText, Parameters and BufferSize, and every service
  ''' call goes through its Connection.
  ''' </summary>
  Private ReadOnly _command As RemoteCommand
  Private ReadOnly _behavior As CommandBehavior
  ''' <summary>
  ''' Identifies the result kept on the service; it is passed to each ReadData call and to
  ''' CloseReader.
  ''' </summary>
  Private ReadOnly _readerId As Guid
  ''' <summary>
  ''' _page holds the rows fetched last, and _pageStart is the position of its first row in the
  ''' whole result, which is the offset the next ReadData asks from.
  ''' </summary>
  Private _page As DataTable
  Private _pageStart As Integer
  ''' <summary>
  ''' Stays at -1 until the first Read, so CurrentRow throws before it; after that it counts within
  ''' _page, not within the whole result.
  ''' </summary>
  Private _index As Integer = -1
  Private _isClosed As Boolean

#Region "Constructors"

  Public Sub New(command As RemoteCommand, behavior As CommandBehavior)
    _command = command
    _behavior = behavior
    ' The query runs on the service here, so creating the reader costs a round trip and fails if
    ' the service call fails.
    _readerId = Connection.Channel.OpenReader(Connection.ApiKey, Connection.RemoteConnectionId, command.CommandText, command.Parameters)
    ' The first page is fetched at once, so FieldCount, GetName and HasRows can answer before any
    ' Read.
    _page = Connection.Channel.ReadData(Connection.ApiKey, _readerId, 0, command.BufferSize)
  End Sub

#End Region

#Region "Paging"

  Private ReadOnly Property Connection() As RemoteConnection
    Get
      Return _command.Connection
    End Get
  End Property

  ''' <summary>
  ''' Example with BufferSize 100 and 250 rows: the first two pages are full, so fetches follow at
  ''' offsets 100 and 200; the third page has 50 rows and is short, so after its last row Read
  ''' returns False without asking again. With exactly 200 rows, the fetch at 200 comes back empty
  ''' and Read returns False.
  ''' </summary>
  Public Overrides Function Read() As Boolean
    If _isClosed Then Throw New InvalidOperationException("The reader is closed.")
    _index += 1
    ' A full page may have more rows behind it on the service; a short one is the last.
    If _index >= _page.Rows.Count AndAlso _page.Rows.Count = _command.BufferSize AndAlso _command.BufferSize > 0 Then
      _pageStart += _page.Rows.Count
      _page = Connection.Channel.ReadData(Connection.ApiKey, _readerId, _pageStart, _command.BufferSize)
      ' Set to 0, not -1, because _index was already advanced for this call.
      _index = 0
    End If
    Return _index < _page.Rows.Count
  End Function

  ''' <summary>
  ''' Throws outside the current page, so reading a value before the first Read or after the last
  ''' one gives InvalidOperationException.
  ''' </summary>
  Private ReadOnly Property CurrentRow() As DataRow
    Get
      If _index < 0 OrElse _index >= _page.Rows.Count Then Throw New InvalidOperationException("No current row.")
      Return _page.Rows(_index)
    End Get
  End Property

  Public Overrides Function NextResult() As Boolean
    ' Each reader holds one result only, so there is never a next one.
    Return False
  End Function

  Public Overrides Sub Close()
    ' _isClosed is set before the service call, so a later Close does nothing even if CloseReader
    ' threw the first time.
    If Not _isClosed Then
      _isClosed = True
      Connection.Channel.CloseReader(Connection.ApiKey, _readerId)
      ' With CommandBehavior.CloseConnection the reader owns the connection and closes it as well.
      If (_behavior And CommandBehavior.CloseConnection) = CommandBehavior.CloseConnection Then
        Connection.Close()
      End If
    End If
  End Sub

#End Region

#Region "State"

  Public Overrides ReadOnly Property Depth() As Integer
    Get
      Return 0
    End Get
  End Property

  Public Overrides ReadOnly Property FieldCount() As Integer
    Get
      ' Column information always comes from the table of the page fetched last.
      Return _page.Columns.Count
    End Get
  End Property

  Public Overrides ReadOnly Property HasRows() As Boolean
    Get
      ' _pageStart only moves past a full, non-empty page, so once rows have been seen this stays
      ' True even when the current page is empty.
      Return _pageStart > 0 OrElse _page.Rows.Count > 0
    End Get
  End Property

  Public Overrides ReadOnly Property IsClosed() As Boolean
    Get
      Return _isClosed
    End Get
  End Property

  Public Overrides ReadOnly Property RecordsAffected() As Integer
    Get
      Return -1
    End Get
  End Property

#End Region

#Region "Columns"

  Public Overrides Function GetName(ordinal As Integer) As String
    Return _page.Columns(ordinal).ColumnName
  End Function

  Public Overrides Function GetOrdinal(name As String) As Integer
    Dim column = _page.Columns(name)
    ' DataColumnCollection gives Nothing for an unknown name, and the exception matches what data
    ' readers throw for a bad column name.
    If column Is Nothing Then Throw New IndexOutOfRangeException(name)
    Return column.Ordinal
  End Function

  Public Overrides Function GetFieldType(ordinal As Integer) As Type
    Return _page.Columns(ordinal).DataType
  End Function

  Public Overrides Function GetDataTypeName(ordinal As Integer) As String
    ' Gives the .NET type name, such as Int32, not a database type name.
    Return GetFieldType(ordinal).Name
  End Function

  Public Overrides Function GetSchemaTable() As DataTable
    Dim schema As New DataTable("SchemaTable")
    schema.Columns.Add("ColumnName", GetType(String))
    schema.Columns.Add("ColumnOrdinal", GetType(Integer))
    schema.Columns.Add("ColumnSize", GetType(Integer))
    schema.Columns.Add("DataType", GetType(Type))
    schema.Columns.Add("AllowDBNull", GetType(Boolean))
    For Each column As DataColumn In _page.Columns
      ' ColumnSize is the DataColumn's MaxLength, which is -1 where no limit is set.
      schema.Rows.Add(column.ColumnName, column.Ordinal, column.MaxLength, column.DataType, column.AllowDBNull)
    Next
    Return schema
  End Function

#End Region

#Region "Values"

  Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
    Get
      Return GetValue(ordinal)
    End Get
  End Property

  Default Public Overrides ReadOnly Property Item(name As String) As Object
    Get
      Return GetValue(GetOrdinal(name))
    End Get
  End Property

  Public Overrides Function GetValue(ordinal As Integer) As Object
    Return CurrentRow(ordinal)
  End Function

  Public Overrides Function GetValues(values As Object()) As Integer
    ' Copies only as many values as both sides hold: an array of 3 against 5 fields gets the first
    ' 3, and the result is 3.
    Dim count = Math.Min(values.Length, FieldCount)
    Array.Copy(CurrentRow.ItemArray, values, count)
    Return count
  End Function

  Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
    Return CurrentRow.IsNull(ordinal)
  End Function

  ''' <summary>
  ''' The typed getters convert with the VB conversion operators, so a stored Decimal 2.5 read by
  ''' GetInt32 gives 2; a DBNull value throws, so check IsDBNull first.
  ''' </summary>
  Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
    Return CBool(GetValue(ordinal))
  End Function

  Public Overrides Function GetByte(ordinal As Integer) As Byte
    Return CByte(GetValue(ordinal))
  End Function

  Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
    Return CopyPart(DirectCast(GetValue(ordinal), Byte()), dataOffset, buffer, bufferOffset, length)
  End Function

  Public Overrides Function GetChar(ordinal As Integer) As Char
    Return CChar(GetValue(ordinal))
  End Function

  Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
    Return CopyPart(GetString(ordinal).ToCharArray(), dataOffset, buffer, bufferOffset, length)
  End Function

  ''' <summary>
  ''' Copies part of a whole value as GetBytes and GetChars do; with no buffer it gives the length.
  ''' </summary>
  Private Shared Function CopyPart(Of T)(data As T(), dataOffset As Long, buffer As T(), bufferOffset As Integer, length As Integer) As Long
    If buffer Is Nothing Then Return data.Length
    ' Example: with 10 elements, dataOffset 8 and length 5, Min(5, 2) gives 2 elements copied; Max
    ' keeps the count from going below 0.
    Dim count = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
    Array.Copy(data, dataOffset, buffer, bufferOffset, count)
    Return count
  End Function

  Public Overrides Function GetDateTime(ordinal As Integer) As Date
    Return CDate(GetValue(ordinal))
  End Function

  Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
    Return CDec(GetValue(ordinal))
  End Function

  Public Overrides Function GetDouble(ordinal As Integer) As Double
    Return CDbl(GetValue(ordinal))
  End Function

  Public Overrides Function GetFloat(ordinal As Integer) As Single
    Return CSng(GetValue(ordinal))
  End Function

  Public Overrides Function GetGuid(ordinal As Integer) As Guid
    ' DirectCast converts nothing, so the stored value must already be a Guid.
    Return DirectCast(GetValue(ordinal), Guid)
  End Function

  Public Overrides Function GetInt16(ordinal As Integer) As Short
    Return CShort(GetValue(ordinal))
  End Function

  Public Overrides Function GetInt32(ordinal As Integer) As Integer
    Return CInt(GetValue(ordinal))
  End Function

  Public Overrides Function GetInt64(ordinal As Integer) As Long
    Return CLng(GetValue(ordinal))
  End Function

  Public Overrides Function GetString(ordinal As Integer) As String
    Return CStr(GetValue(ordinal))
  End Function

  Public Overrides Function GetEnumerator() As IEnumerator
    ' The second argument makes DbEnumerator close this reader when enumeration ends, but only
    ' when the reader also owns the connection.
    Return New DbEnumerator(Me, (_behavior And CommandBehavior.CloseConnection) = CommandBehavior.CloseConnection)
  End Function

#End Region

End Class
End Namespace
