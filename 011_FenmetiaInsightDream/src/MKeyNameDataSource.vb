' Lists the defined key names with their titles. It reads M_KEYS for versions below 305 and
' M_INDICES from 305 on, as reported by DreamHelper. The constructor fixes the table owner and
' parameter prefix and pre-formats the FROM clause. GetCollection then concatenates the clauses,
' opens the shared connection for one reader and copies each row into an MKeyName.
Imports Fenmetia.Insight.Configuration
Imports System.Data


Friend Class MKeyNameDataSource
    ''' <summary>
    ''' DNomKeyDataSource writes NOMINAL_OBJECTID into D_INDEXMAP.OBJECTID and matches on it there.
    ''' </summary>
    Public Const NOMINAL_OBJECTID As Integer = 1031
    Public Const ACCOUNT_OBJECTID As Integer = 1003

    Private WithEvents _connection As IDbConnection
    Private WithEvents _command As IDbCommand

    Private _dreamVersion As Integer
    Private _selectClause As String = "SELECT KEYNAME, TITLE "
    Private _fromClause As String = "FROM {0}.M_KEYS "
    Private _primaryWhereClause As String = "WHERE M_KEYS.KEYNAME = @KeyName "
    Private _orderByClause As String = "ORDER BY M_KEYS.KEYNAME"
    Private _whereClause As String
    Private _joinClause As String
    Private _groupByClause As String

    Private _tableOwner As String
    Private _parameterPrefix As String


    Friend Sub New(ByVal connection As Connection)
        Dim tableOwnerParameter As IParameter

        tableOwnerParameter = connection.Parameters("TableOwner")
        If tableOwnerParameter Is Nothing Then Throw New Exception("TableOwner not set.")
        Me._tableOwner = tableOwnerParameter.DefaultValue

        _dreamVersion = DreamHelper.DreamVersion(connection)
        If _dreamVersion >= 305 Then
            _selectClause = "SELECT KEYNAME, TITLE "
            _fromClause = "FROM {0}.M_INDICES "
            _primaryWhereClause = "WHERE M_INDICES.KEYNAME = {1}KEYNAME "
            _orderByClause = "ORDER BY M_INDICES.KEYNAME"
        End If

        Me._connection = connection.GetDBConnection
        Me._command = Me._connection.CreateCommand
        Me._parameterPrefix = connection.DataProvider.ParameterPrefix

        Me._fromClause = String.Format(_fromClause, _tableOwner, _parameterPrefix)
    End Sub


    ''' <summary>
    ''' A failed ExecuteReader leaves no reader whose closing would close the connection, so the
    ''' connection is closed here before the exception is rethrown.
    ''' </summary>
    Private Function GetDataReader(ByVal command As IDbCommand) As IDataReader
        With command
            Me._connection.Open()
            Try
                Return .ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                Me._connection.Close()
                Throw
            End Try
        End With
    End Function


    Friend Function GetCollection() As MKeyNameCollection
        ' This class never assigns _joinClause or _whereClause, so they concatenate as empty
        ' strings, and the query returns every key name ordered by name.
        Me._command.CommandText = _selectClause & _fromClause & _joinClause & _whereClause & _orderByClause
        Return GetCollection(_command)
    End Function

    Private Function GetCollection(ByVal dBCommand As IDbCommand) As MKeyNameCollection
        Dim reader As IDataReader
        Dim collection As MKeyNameCollection
        Dim item As MKeyName

        reader = GetDataReader(dBCommand)
        collection = New MKeyNameCollection
        Do While reader.Read
            item = New MKeyName
            item.KeyName = reader("KEYNAME").ToString()
            item.Title = reader("TITLE").ToString
            collection.Add(item)
        Loop
        ' Closing the reader also closes the shared connection through
        ' CommandBehavior.CloseConnection.
        reader.Close()
        Return collection
    End Function

End Class
