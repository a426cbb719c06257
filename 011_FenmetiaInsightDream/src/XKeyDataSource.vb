' Reads, fills, prunes and updates the X_KEY table through one connection and one reusable command
' held by the instance. The constructor picks SQL fragment templates by the value from
' DreamHelper.DreamVersion. At 305 and above the joined key table changes from M_KEYS to
' M_INDICES. It then stamps the table owner into the fragments, and every method builds its SQL
' from them. Writes open the connection, run the command and close it in Finally; reads leave
' closing to the reader. GetItemsNotInMKeys and DeleteItemsNotInMKeys use the same condition, so
' the delete removes the rows that read lists.
#Region "Imports"

Imports Fenmetia.Insight.Configuration

#End Region

Friend Class XKeyDataSource

#Region "Private Variables"

    Private WithEvents _connection As IDbConnection
    Private WithEvents _command As IDbCommand

    Private _dreamVersion As Integer
    ''' <summary>
    ''' Templates with {0} for the table owner; with owner dbo, after the constructor formats it,
    ''' the from fragment becomes 'FROM dbo.X_KEY '.
    ''' </summary>
    Private _selectClause As String = "SELECT {0}.X_KEY.KEYNAME, {0}.X_KEY.KEYLEDGER, S7KEYLEDGER, {0}.X_KEY.KEYSTATE, KEYONETOONE, {0}.M_KEYS.TITLE "
    Private _fromClause As String = "FROM {0}.X_KEY "
    Private _joinClause As String = "LEFT OUTER JOIN {0}.M_KEYS ON {0}.M_KEYS.KEYNAME = {0}.X_KEY.KEYNAME "
    Private _primaryWhereClause As String = "WHERE KEYNAME = @KeyName "
    Private _orderByClause As String = "ORDER BY {0}.X_KEY.KEYNAME"
    ''' <summary>
    ''' Assigned only by GetItemsNotInMKeys and kept afterwards, so later GetCollection() calls on
    ''' this instance reuse that filter; before that it is Nothing, which string concatenation
    ''' treats as empty.
    ''' </summary>
    Private _whereClause As String
    Private _groupByClause As String

    Private _parameterPrefix As String
    Private _tableOwner As String

#End Region

#Region "Constructor"

    Friend Sub New(connection As Connection)
        ' Construction stops without a TableOwner parameter, because every statement here is
        ' qualified with the owner.
        If Not connection.Parameters("TableOwner") Is Nothing Then
            _tableOwner = connection.Parameters("TableOwner").DefaultValue
        Else
            Throw New Exception("TableOwner not set.")
        End If

        _dreamVersion = DreamHelper.DreamVersion(connection)
        ' This check must run before the String.Format calls below so the replacement templates
        ' also get the owner; the new select and order-by fragments hold no placeholder and pass
        ' through unchanged.
        If _dreamVersion >= 305 Then
            _selectClause = "SELECT X_KEY.KEYNAME, X_KEY.KEYLEDGER, S7KEYLEDGER, X_KEY.KEYSTATE, X_KEY.KEYONETOONE, M_INDICES.TITLE "
            _fromClause = "FROM {0}.X_KEY "
            _joinClause = "LEFT OUTER JOIN {0}.M_INDICES ON M_INDICES.KEYNAME = X_KEY.KEYNAME "
            _primaryWhereClause = "WHERE X_KEY.KEYNAME = @KeyName "
            _orderByClause = "ORDER BY X_KEY.KEYNAME"
        End If

        _connection = connection.GetDBConnection
        _command = _connection.CreateCommand()

        _selectClause = String.Format(_selectClause, _tableOwner)
        _fromClause = String.Format(_fromClause, _tableOwner)
        _joinClause = String.Format(_joinClause, _tableOwner)
        _orderByClause = String.Format(_orderByClause, _tableOwner)

        _parameterPrefix = connection.DataProvider.ParameterPrefix
    End Sub

#End Region

#Region "Methods"
#Region "Private Utility Methods"

    ''' <summary>
    ''' Returns a reader that closes the shared connection when the reader is closed, so callers
    ''' must close it; if execution throws, the connection is closed here before the exception is
    ''' rethrown.
    ''' </summary>
    Private Function GetDataReader(ByVal command As IDbCommand) As IDataReader
        _connection.Open()

        Try
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            _connection.Close()
            Throw
        End Try
    End Function

#End Region

#Region "Read Methods"

    Friend Function GetCollection() As XKeyCollection
        _command.CommandText = _selectClause + _fromClause + _joinClause + _whereClause + _orderByClause
        Return GetCollection(_command)
    End Function

    Private Function GetCollection(ByVal dBCommand As IDbCommand) As XKeyCollection
        Dim r As IDataReader
        r = GetDataReader(dBCommand)

        Dim collection As New XKeyCollection

        ' Each row becomes one XKey; ToString on a DBNull column gives an empty string, so a TITLE
        ' missing because the left join found no match arrives as an empty string.
        While r.Read()
            Dim sKey As New XKey
            sKey.KeyLedger = r.Item("KEYLEDGER").ToString
            sKey.KeyName = r.Item("KEYNAME").ToString
            sKey.KeyOneToOne = r.Item("KEYONETOONE").ToString
            sKey.KeyState = r.Item("KEYSTATE").ToString
            sKey.S7KeyLedger = r.Item("S7KEYLEDGER").ToString
            sKey.Title = r.Item("TITLE").ToString
            collection.Add(sKey)
        End While
        r.Close()

        Return collection
    End Function

    Friend Function GetItemsNotInMKeys() As XKeyCollection
        ' Keeps X_KEY rows with no matching key-table row, which the left outer join leaves NULL,
        ' or whose match has KEYVALUE 'O'.
        If _dreamVersion < 305 Then
            _whereClause = String.Format("WHERE {0}.M_KEYS.KEYNAME Is NULL OR {0}.M_KEYS.KEYVALUE = 'O' ", _tableOwner)
        Else
            _whereClause = String.Format("WHERE M_INDICES.KEYNAME IS NULL OR M_INDICES.KEYVALUE = 'O' ", _tableOwner)
        End If

        Return GetCollection()
    End Function

#End Region

#Region "Create Methods"

    Friend Sub InsertFromMKeys()
        If _dreamVersion < 305 Then
            _command.CommandText = String.Format("INSERT INTO {0}.X_KEY (KEYNAME, KEYLEDGER, KEYSTATE, KEYONETOONE) " +
                "SELECT {0}.M_KEYS.KEYNAME, {0}.M_KEYS.KEYLEDGER, {0}.M_KEYS.KEYSTATE, 'N' " +
                "FROM {0}.M_KEYS LEFT OUTER JOIN {0}.X_KEY ON {0}.M_KEYS.KEYNAME = {0}.X_KEY.KEYNAME " +
                "WHERE {0}.X_KEY.KEYNAME Is NULL AND {0}.M_KEYS.KEYVALUE = 'C' ", _tableOwner)
            'Insert values into X_KEY table only where values don't already exist
        Else
            'Keyname translation: 1031 => 'N' when 1003 => 'C' 
            _command.CommandText = String.Format("INSERT INTO {0}.X_KEY (KEYNAME, KEYLEDGER, KEYSTATE, KEYONETOONE) " +
                "SELECT M_INDICES.KEYNAME, CASE M_INDICES.OBJECTID WHEN 1031 THEN 'N' WHEN 1003 THEN 'C' ELSE NULL END, M_INDICES.KEYSTATE, 'N' " +
                "FROM {0}.M_INDICES LEFT OUTER JOIN {0}.X_KEY ON M_INDICES.KEYNAME = X_KEY.KEYNAME " +
                "WHERE X_KEY.KEYNAME IS NULL AND M_INDICES.KEYVALUE = 'C' ", _tableOwner)
            'Insert values into X_KEY table only where values don't already exist
        End If

        ' The shared command may still carry parameters from Update, and this statement uses none.
        _command.Parameters.Clear()

        ' Open sits inside Try so Finally closes the connection whether the statement succeeds or
        ' fails; the State check skips Close when Open itself threw.
        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try

    End Sub

#End Region

#Region "Update Methods"

    Friend Sub Update(entity As XKey)
        ' Replace turns 'FROM dbo.X_KEY ' into 'UPDATE dbo.X_KEY '; the SET list names the
        ' prefixed parameters added below, and _primaryWhereClause picks the row by key name.
        _command.CommandText = _fromClause.Replace("FROM", "UPDATE") + _
            String.Format(" SET KEYLEDGER = {0}KEYLEDGER, KEYNAME = {0}KEYNAME, KEYONETOONE = {0}KEYONETOONE, KEYSTATE = {0}KEYSTATE, S7KEYLEDGER = {0}S7KEYLEDGER ", _parameterPrefix) + _
            _primaryWhereClause

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", entity.KeyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyLedger", entity.KeyLedger)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyOneToOne", entity.KeyOneToOne)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyState", entity.KeyState)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "S7KeyLedger", entity.S7KeyLedger)

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

#End Region

    Friend Sub DeleteItemsNotInMKeys()
        ' Produces a T-SQL delete with its own FROM and join, e.g. 'DELETE dbo.X_KEY FROM
        ' dbo.X_KEY LEFT OUTER JOIN dbo.M_KEYS ON ...', so only X_KEY rows are removed.
        _command.CommandText = String.Format("DELETE {0}.X_KEY ", _tableOwner) + _fromClause + _joinClause

        If _dreamVersion < 305 Then
            _command.CommandText += String.Format("WHERE {0}.M_KEYS.KEYNAME Is NULL OR {0}.M_KEYS.KEYVALUE = 'O' ", _tableOwner)
        Else 'V3.05
            _command.CommandText += String.Format("WHERE {0}.M_INDICES.KEYNAME IS NULL OR {0}.M_INDICES.KEYVALUE = 'O' ", _tableOwner)
        End If

        _command.Parameters.Clear()

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try

    End Sub

    Friend Sub CreateTable()
        ' Creates the table and, in the same batch, a unique clustered index on KEYNAME; that
        ' index rejects duplicate names, which InsertFromMKeys avoids by inserting only names
        ' X_KEY does not yet hold.
        _command.CommandText = "CREATE TABLE " + _tableOwner + ".X_KEY (" + _
        "     KEYNAME varchar (12) NOT NULL ," + _
        "     KEYLEDGER char (1) NULL ," + _
        "     S7KEYLEDGER char (1) NULL ," + _
        "     KEYSTATE char (1) NULL ," + _
        "     KEYONETOONE char (1) NULL " + _
        ")  CREATE UNIQUE CLUSTERED INDEX X_KEY_PK ON " + _tableOwner + ".X_KEY (" + _
        "    KEYNAME " + _
        ")"

        _command.Parameters.Clear()

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

#End Region

End Class
