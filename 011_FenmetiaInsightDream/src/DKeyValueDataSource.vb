' Reads, inserts and deletes key/value/title rows in one lookup table per table owner. That table
' is D_KEYVALUES, or D_INDEXITEMS from Dream version 305 on. The constructor builds the
' owner-qualified FROM clause and the parameter prefix once, and every method then reuses the one
' shared command and connection, clearing its parameters each time. GetCollectionByKeyName
' remembers its filter, so a later GetCollection() repeats it. The insert methods copy missing
' rows, with titles, from the nominal or account master tables.
Imports Fenmetia.Insight.Configuration

Friend Class DKeyValueDataSource
    Private Property _connection As IDbConnection
    Private Property _command As IDbCommand
    Private _dreamVersion As Integer
    Private _parameterPrefix As String

    ''' <summary>
    ''' Default clauses for versions before 305. The constructor swaps the table for later versions,
    ''' and {0} in the FROM clause receives the table owner.
    ''' </summary>
    Private _selectClause As String = "SELECT KEYNAME, KEYVALUE, TITLE "
    Private _fromClause As String = "FROM {0}.D_KEYVALUES "
    Private _primaryWhereClause As String = "WHERE KEYNAME = @KeyName AND KEYVALUE = @KeyValue  "
    Private _orderByClause As String = "ORDER BY KEYNAME, KEYVALUE "
    ''' <summary>
    ''' Stays Nothing until GetCollectionByKeyName sets it. A Nothing clause concatenates as empty
    ''' text, so it simply drops out of the SQL.
    ''' </summary>
    Private _whereClause As String
    Private _joinClause As String
    Private _groupByClause As String

    Private _tableOwner As String
    Private _companyCode As String
    Private _keyName As String

    Friend Sub New(ByVal connection As Connection)
        Dim tableOwner = connection.Parameters("TableOwner")
        ' TableOwner and CompanyCode must both be in the connection's parameters. A missing one
        ' throws before any database connection is created.
        If tableOwner Is Nothing Then
            Throw New Exception("TableOwner not set.")
        End If
        _tableOwner = tableOwner.DefaultValue
        _dreamVersion = DreamHelper.DreamVersion(connection)
        If _dreamVersion >= 305 Then
            _selectClause = "SELECT KEYNAME, KEYVALUE, TITLE "
            _fromClause = "FROM {0}.D_INDEXITEMS "
            _primaryWhereClause = "WHERE KEYNAME = @KeyName AND KEYVALUE = @KeyValue  "
            _orderByClause = "ORDER BY KEYNAME, KEYVALUE "
        End If
        Dim companyCode = connection.Parameters("CompanyCode")
        If companyCode Is Nothing Then
            Throw New Exception("CompanyCode not set.")
        End If
        _companyCode = companyCode.DefaultValue
        _connection = connection.GetDBConnection
        _command = _connection.CreateCommand
        ' This must come after the version switch so the chosen table gets the owner. With owner
        ' dbo on version 305 or later it yields "FROM dbo.D_INDEXITEMS ".
        _fromClause = String.Format(_fromClause, _tableOwner)
        ' The provider's prefix is put both into parameter names in the SQL text and into the
        ' added parameters, so the two match.
        _parameterPrefix = connection.DataProvider.ParameterPrefix
    End Sub

    ''' <summary>
    ''' Opens the shared connection and returns a reader that closes it when the reader closes. If
    ''' execution throws, the connection is closed here and the error rethrown, so callers need only
    ''' close the reader.
    ''' </summary>
    Private Function GetDataReader(ByVal command As IDbCommand) As IDataReader
        With command
            _connection.Open()
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                _connection.Close()
                Throw
            End Try
        End With
    End Function

    ''' <summary>
    ''' Uses the _whereClause and key name left by the last GetCollectionByKeyName call. Before
    ''' any such call, _whereClause is Nothing, which joins as empty text, so every row is returned.
    ''' </summary>
    Friend Function GetCollection() As DKeyValueCollection
        _command.CommandText = _selectClause & _fromClause & _joinClause & _whereClause & _orderByClause
        _command.Parameters.Clear()
        If _whereClause IsNot Nothing Then CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", _keyName)
        Return GetCollection(_command)
    End Function
    ''' <summary>
    ''' Builds one DKeyValue per row. ToString turns a database null into empty text, so no field
    ''' stays Nothing.
    ''' </summary>
    Private Function GetCollection(ByVal dBCommand As IDbCommand) As DKeyValueCollection
        Dim reader As IDataReader
        Dim ent As DKeyValue
        Dim coll As New DKeyValueCollection

        reader = GetDataReader(dBCommand)
        Try
        With reader
            While .Read
                ent = New DKeyValue
                ent.KeyName = reader("KEYNAME").ToString
                ent.KeyValue = reader("KEYVALUE").ToString
                ent.Title = reader("TITLE").ToString
                coll.Add(ent)
            End While
            .Close()
        End With
        Finally
            ' Closing the reader also closes the connection because of CloseConnection, even if
            ' reading failed partway.
            reader.Close()
        End Try

        Return coll
    End Function
    Friend Function GetCollectionByKeyName(ByVal keyName As String) As DKeyValueCollection
        Dim param As IDataParameter
        ' With prefix @ this gives "WHERE KEYNAME = @KeyName ". The clause and key are kept for
        ' GetCollection() to reuse.
        _whereClause = String.Format("WHERE KEYNAME = {0}KeyName ", _parameterPrefix)
        _keyName = keyName
        _command.CommandText = _selectClause & _fromClause & _joinClause & _whereClause & _orderByClause
        _command.Parameters.Clear()

        param = _command.CreateParameter
        param.ParameterName = String.Concat(_parameterPrefix, "KeyName")
        param.Value = keyName
        _command.Parameters.Add(param)

        Return GetCollection(_command)
    End Function

    'Insert
    Friend Sub InsertByNomKey(ByVal keyName As String)
        ' The target is made by rewriting the formatted FROM clause, so "FROM dbo.D_KEYVALUES "
        ' becomes "INSERT INTO dbo.D_KEYVALUES ". The left join with IS NULL keeps only pairs not
        ' already stored, so a rerun adds nothing already present.
        If _dreamVersion < 305 Then
            _command.CommandText = _
                String.Format(_fromClause.Replace("FROM", "INSERT INTO") & " (KEYNAME, KEYVALUE, TITLE) " & _
                    "SELECT {0}.D_NOMKEYS.KEYNAME, {0}.D_NOMKEYS.KEYVALUE, {0}.M_NOMINAL.TITLE " & _
                    "FROM {0}.D_NOMKEYS INNER JOIN " & _
                    "{0}.M_NOMINAL ON {0}.M_NOMINAL.NOMINAL = {0}.D_NOMKEYS.KEYVALUE " & _
                    "LEFT OUTER JOIN {0}.D_KEYVALUES ON {0}.D_KEYVALUES.KEYNAME = {0}.D_NOMKEYS.KEYNAME AND " & _
                    "{0}.D_KEYVALUES.KEYVALUE = {0}.D_NOMKEYS.KEYVALUE " & _
                    "WHERE {0}.D_NOMKEYS.KEYNAME = {1}KeyName AND {0}.D_KEYVALUES.KEYNAME IS NULL " & _
                    "AND {0}.M_NOMINAL.COMPANYCODE = {1}CompanyCode ", _tableOwner, _parameterPrefix)
        Else
            ' From 305 the source is D_INDEXMAP joined to M_NOMINAL by identity, OBJECTID is
            ' copied too, and rows are limited to the stored company code.
            _command.CommandText = _
                String.Format("INSERT INTO {0}.D_INDEXITEMS (KEYNAME, OBJECTID, KEYVALUE, TITLE) " & _
                    "SELECT D_INDEXMAP.KEYNAME, D_INDEXMAP.OBJECTID, D_INDEXMAP.KEYVALUE, M_NOMINAL.TITLE " & _
                    "FROM {0}.D_INDEXMAP INNER JOIN " & _
                    "{0}.M_NOMINAL ON M_NOMINAL.NOMINALID = D_INDEXMAP.SQSIDENTITY " & _
                    "LEFT OUTER JOIN {0}.D_INDEXITEMS ON D_INDEXITEMS.KEYNAME = D_INDEXMAP.KEYNAME AND " & _
                    "D_INDEXITEMS.KEYVALUE = D_INDEXMAP.KEYVALUE " & _
                    "WHERE D_INDEXMAP.KEYNAME = {1}KEYNAME AND M_NOMINAL.COMPANYCODE = {1}COMPANYCODE " & _
                    "AND D_INDEXITEMS.KEYNAME IS NULL ", _tableOwner, _parameterPrefix, 1031)
        End If

        _command.Parameters.Clear()

        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYNAME", keyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPANYCODE", _companyCode)

        ' Close runs only if the connection is open, whether the insert succeeded or threw.
        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
    End Sub
    Friend Sub InsertByAcctKey(ByVal keyName As String)
        ' Titles come from M_ACCOUNT, matched on ledger and account before 305 and on account
        ' identity from 305. No company code is applied.
        If _dreamVersion < 305 Then
            _command.CommandText = _
                String.Format(_fromClause.Replace("FROM", "INSERT INTO") & " (KEYNAME, KEYVALUE, TITLE) " & _
                    "SELECT {0}.D_ACCTKEYS.KEYNAME, {0}.D_ACCTKEYS.KEYVALUE, {0}.M_ACCOUNT.TITLE " & _
                    "FROM {0}.D_ACCTKEYS INNER JOIN " & _
                    "{0}.M_ACCOUNT ON {0}.M_ACCOUNT.LEDGER = {0}.D_ACCTKEYS.LEDGER AND {0}.M_ACCOUNT.ACCOUNT = {0}.D_ACCTKEYS.KEYVALUE " & _
                    "LEFT OUTER JOIN {0}.D_KEYVALUES ON {0}.D_KEYVALUES.KEYNAME = {0}.D_ACCTKEYS.KEYNAME AND " & _
                    "{0}.D_KEYVALUES.KEYVALUE = {0}.D_ACCTKEYS.KEYVALUE " & _
                    "WHERE {0}.D_ACCTKEYS.KEYNAME = {1}KeyName AND {0}.D_KEYVALUES.KEYNAME IS NULL ", _tableOwner, _parameterPrefix)
        Else
            _command.CommandText = _
                String.Format("INSERT INTO {0}.D_INDEXITEMS (KEYNAME, OBJECTID, KEYVALUE, TITLE) " & _
                    "SELECT D_INDEXMAP.KEYNAME, D_INDEXMAP.OBJECTID, D_INDEXMAP.KEYVALUE, M_ACCOUNT.TITLE " & _
                    "FROM {0}.D_INDEXMAP INNER JOIN " & _
                    "{0}.M_ACCOUNT ON M_ACCOUNT.ACCOUNTID = D_INDEXMAP.SQSIDENTITY " & _
                    "LEFT OUTER JOIN {0}.D_INDEXITEMS ON D_INDEXITEMS.KEYNAME = D_INDEXMAP.KEYNAME AND " & _
                    "D_INDEXITEMS.KEYVALUE = D_INDEXMAP.KEYVALUE " & _
                    "WHERE D_INDEXMAP.KEYNAME = {1}KEYNAME " & _
                    "AND D_INDEXITEMS.KEYNAME IS NULL ", _tableOwner, _parameterPrefix, 1003)
        End If

        _command.Parameters.Clear()

        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", keyName)

        Try
            _connection.Open()
            _command.ExecuteNonQuery()
        Finally
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
    End Sub

    'Delete
    Friend Sub DeleteByKeyName(ByVal keyName As String)
        ' The pattern % matches every value, so all rows for the key name go.
        DeleteByKeyName(keyName, "%")
    End Sub
    ''' <summary>
    ''' keyValue is a LIKE pattern, so % or _ in it can match several rows.
    ''' </summary>
    Friend Sub DeleteByKeyName(ByVal keyName As String, ByVal keyValue As String)
        _command.CommandText = _
            "DELETE " & Me._fromClause & _
                String.Format("WHERE KEYNAME = {0}KeyName AND KEYVALUE LIKE {0}KeyValue ", _parameterPrefix)

        _command.Parameters.Clear()

        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", keyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyValue", keyValue)
        Try
            _connection.Open()
            _command.ExecuteNonQuery()
        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub
End Class
