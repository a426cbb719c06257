' Reads, inserts and deletes key name/value assignments for the nominal records of one company. It
' chooses between two table layouts by the version that DreamHelper reports: below 305 the keys
' live in D_NOMKEYS, and from 305 on they live in D_INDEXITEMS and D_INDEXMAP, linked to
' M_NOMINAL. The constructor takes the table owner, company code and parameter prefix from the
' connection and pre-formats the shared clause strings, which the query methods then concatenate.
' All methods share one connection and one command object, so each call replaces the command text
' and parameters of the previous one, and calls must not overlap. Each call opens the connection
' and closes it again when done.
Imports Fenmetia.Insight.Configuration
Imports System.Data


Friend Class DNomKeyDataSource

    ''' <summary>
    ''' Opened by each query method and closed again in its Finally block, so it is closed between
    ''' calls.
    ''' </summary>
    Private WithEvents _connection As IDbConnection
    ''' <summary>
    ''' A single command reused by every method; each call overwrites its text and parameters.
    ''' </summary>
    Private WithEvents _command As IDbCommand

    ''' <summary>
    ''' Version from DreamHelper. A value of 305 or above selects the index-table layout in the
    ''' constructor and in every query method.
    ''' </summary>
    Private _dreamVersion As Integer
    ''' <summary>
    ''' Clause templates. {0} is replaced by the table owner in the constructor, and {1} marks where
    ''' the provider's parameter prefix goes. When the version is 305 or higher, the constructor
    ''' swaps these for the index-table forms.
    ''' </summary>
    Private _selectClause As String = "SELECT {0}.D_NOMKEYS.NOMINAL, {0}.D_NOMKEYS.KEYNAME, {0}.D_NOMKEYS.KEYVALUE, {0}.D_NOMKEYS.COMPANYCODE, {0}.M_NOMINAL.TITLE "
    Private _fromClause As String = "FROM {0}.D_NOMKEYS "
    Private _joinClause As String = "LEFT OUTER JOIN {0}.M_NOMINAL ON {0}.M_NOMINAL.NOMINAL = {0}.D_NOMKEYS.NOMINAL AND {0}.M_NOMINAL.COMPANYCODE = {0}.D_NOMKEYS.COMPANYCODE "
    Private _orderByClause As String = "ORDER BY {0}.D_NOMKEYS.COMPANYCODE, {0}.D_NOMKEYS.NOMINAL "
    Private _primaryWhereClause As String = "WHERE {0}.D_NOMKEYS.COMPANYCODE = {1}CompanyCode AND KEYNAME = {1}KeyName "
    ''' <summary>
    ''' Stays Nothing until GetCollectionByKeyName runs. While it is Nothing, the &amp;
    ''' concatenation treats it as an empty string, so GetCollection runs with no WHERE clause.
    ''' </summary>
    Private _whereClause As String
    Private _groupByClause As String

    Private _parameterPrefix As String
    Private _tableOwner As String
    ''' <summary>
    ''' Company code from the connection's CompanyCode parameter. Every filtered read, insert and
    ''' delete binds it, which keeps that work within one company.
    ''' </summary>
    Private _companyCode As String
    ''' <summary>
    ''' Key name and value from the last GetCollectionByKeyName call. GetCollection rebinds them so
    ''' it can repeat that filtered query.
    ''' </summary>
    Private _lastKeyName As String
    Private _lastKeyValue As String


    Friend Sub New(ByVal connection As Connection)
        Dim tableOwnerParameter As IParameter
        Dim companyCodeParameter As IParameter

        ' TableOwner and CompanyCode must both exist as connection parameters, and only their
        ' DefaultValue is used. A missing one aborts construction with an exception.
        tableOwnerParameter = connection.Parameters("TableOwner")
        If tableOwnerParameter Is Nothing Then Throw New Exception("TableOwner not set.")
        Me._tableOwner = tableOwnerParameter.DefaultValue
        _dreamVersion = DreamHelper.DreamVersion(connection)

        ' From version 305 the templates are replaced before formatting, so the String.Format
        ' calls below still put the owner into the new FROM and JOIN text.
        If _dreamVersion >= 305 Then
            _selectClause = "SELECT M_NOMINAL.NOMINAL, D_INDEXITEMS.KEYNAME, D_INDEXITEMS.KEYVALUE," &
                            "M_NOMINAL.COMPANYCODE, M_NOMINAL.TITLE "
            _fromClause = "FROM {0}.D_INDEXITEMS "
            _joinClause = "LEFT OUTER JOIN {0}.D_INDEXMAP ON D_INDEXMAP.KEYNAME = D_INDEXITEMS.KEYNAME AND " &
                          "D_INDEXMAP.KEYVALUE = D_INDEXITEMS.KEYVALUE AND " &
                          "D_INDEXMAP.OBJECTID = D_INDEXITEMS.OBJECTID " &
                          "LEFT OUTER JOIN {0}.M_NOMINAL ON M_NOMINAL.NOMINALID = D_INDEXMAP.SQSIDENTITY "
            _orderByClause = "ORDER BY M_NOMINAL.COMPANYCODE, M_NOMINAL.NOMINAL "
            _primaryWhereClause = "WHERE D_INDEXITEMS.OBJECTID = 1003 AND D_INDEXITEMS.KEYNAME = @KEYNAME "
        End If

        companyCodeParameter = connection.Parameters("CompanyCode")
        If companyCodeParameter Is Nothing Then Throw New Exception("CompanyCode not set.")
        Me._companyCode = companyCodeParameter.DefaultValue

        ' The connection and command are created once here and kept for the lifetime of the
        ' object.
        Me._connection = connection.GetDBConnection
        Me._command = Me._connection.CreateCommand
        Me._parameterPrefix = connection.DataProvider.ParameterPrefix

        ' Formatting happens once, so {0} is gone from these strings afterwards. Later methods
        ' that embed _fromClause or _joinClause in another String.Format get the owner already in
        ' place.
        Me._selectClause = String.Format(_selectClause, _tableOwner)
        Me._joinClause = String.Format(_joinClause, _tableOwner)
        Me._fromClause = String.Format(_fromClause, _tableOwner, _parameterPrefix)
        Me._orderByClause = String.Format(_orderByClause, _tableOwner)
    End Sub


    ''' <summary>
    ''' Opens the shared connection and returns a reader created with
    ''' CommandBehavior.CloseConnection, so closing the reader also closes the connection. The
    ''' caller must close the reader.
    ''' </summary>
    Private Function GetDataReader(ByVal command As IDbCommand) As IDataReader
        With command
            Me._connection.Open()
            Return .ExecuteReader(CommandBehavior.CloseConnection)
        End With
    End Function


    ''' <summary>
    ''' Repeats the query with whatever WHERE clause the last GetCollectionByKeyName left behind. It
    ''' rebinds the key name, key value and company code because an insert or delete may have reused
    ''' the command in between. Before any filtered call, _whereClause is Nothing and the query
    ''' returns every row, of all companies, in ORDER BY order.
    ''' </summary>
    Friend Function GetCollection() As DNomKeyCollection
        Me._command.CommandText = _selectClause & _fromClause & _joinClause & _whereClause & _orderByClause
        If _whereClause IsNot Nothing Then
            Me._command.Parameters.Clear()
            CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "KeyName", _lastKeyName)
            CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "KeyValue", _lastKeyValue)
            CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "CompanyCode", _companyCode)
        End If
        Return GetCollection(_command)
    End Function


    Friend Function GetCollectionByKeyName(ByVal keyName As String) As DNomKeyCollection
        ' Passes "%" as the LIKE pattern for the value, so every value under keyName matches.
        Return GetCollectionByKeyName(keyName, "%")
    End Function


    ''' <summary>
    ''' Builds the WHERE clause for the current layout and binds the three parameters. It stores the
    ''' clause in _whereClause, with keyName and keyValue, so GetCollection can repeat the query.
    ''' keyValue is compared with LIKE and may hold wildcards: for example, "A%" returns this
    ''' company's rows for keyName whose value starts with A.
    ''' </summary>
    Friend Function GetCollectionByKeyName(ByVal keyName As String, ByVal keyValue As String) As DNomKeyCollection
        If _dreamVersion < 305 Then
            _whereClause = String.Format("WHERE {0}.D_NOMKEYS.COMPANYCODE = {1}CompanyCode AND {0}.D_NOMKEYS.KEYNAME = {1}KeyName AND {0}.D_NOMKEYS.KEYVALUE LIKE {1}KeyValue ", _tableOwner, _parameterPrefix)
        Else
            ' Column references here are not owner-qualified; the owner appears only in the FROM
            ' and JOIN clauses built in the constructor.
            _whereClause = String.Format("WHERE M_NOMINAL.COMPANYCODE = {1}CompanyCode AND D_INDEXITEMS.KEYNAME = {1}KeyName AND D_INDEXITEMS.KEYVALUE LIKE {1}KeyValue ", _tableOwner, _parameterPrefix)
        End If
        Me._command.CommandText = _selectClause & _fromClause & _joinClause & _whereClause & _orderByClause
        Me._command.Parameters.Clear()
        _lastKeyName = keyName
        _lastKeyValue = keyValue
        CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "KeyName", keyName)
        CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "KeyValue", keyValue)
        CommandManager.AddParamWithValue(Me._command, Me._parameterPrefix, "CompanyCode", _companyCode)
        Return GetCollection(Me._command)
    End Function

    ''' <summary>
    ''' Copies each row into a DNomKey, converting every column with ToString, so a NULL from the
    ''' outer join (for example a TITLE with no matching nominal) becomes an empty string. The
    ''' Finally closes the reader and the connection even when reading fails.
    ''' </summary>
    Private Function GetCollection(ByVal dBCommand As IDbCommand) As DNomKeyCollection
        Dim reader As IDataReader = Nothing
        Dim collection As DNomKeyCollection
        Dim item As DNomKey

        Try
            reader = GetDataReader(dBCommand)
            collection = New DNomKeyCollection
            Do While reader.Read
                item = New DNomKey
                item.CompanyCode = reader("COMPANYCODE").ToString()
                item.KeyName = reader("KEYNAME").ToString()
                item.KeyValue = reader("KEYVALUE").ToString()
                item.Nominal = reader("NOMINAL").ToString()
                item.Title = reader("TITLE").ToString()
                collection.Add(item)
            Loop
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
            ' Usually the connection is already closed through the reader's CloseConnection
            ' behaviour. This check covers a failure before any reader existed, such as
            ' ExecuteReader throwing after Open.
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
        Return collection
    End Function

    ''' <summary>
    ''' Adds keyName to each nominal of the company whose code matches the LIKE pattern
    ''' compareString and which does not have it yet. The anti-join puts the key name into the join
    ''' condition, and the IS NULL test keeps only nominals with no match, so repeating the call
    ''' inserts nothing new.
    ''' </summary>
    Public Sub InsertByKeyName(ByVal keyName As String, ByVal compareString As String)
        If _dreamVersion < 305 Then
            ' The LEFT join is flipped to RIGHT so that every M_NOMINAL row survives, and the
            ' appended AND conditions extend that join's ON clause. For example, with
            ' compareString "40%", nominal 4000 with no keyName row valued 4000 gets one, with
            ' NOMINAL and KEYVALUE both 4000.
            _command.CommandText = String.Format("INSERT INTO {0}.D_NOMKEYS " &
                                                    "(NOMINAL, KEYVALUE, KEYNAME, COMPANYCODE) " &
                                                    "SELECT {0}.M_NOMINAL.NOMINAL, {0}.M_NOMINAL.NOMINAL, {1}KeyName, {0}.M_NOMINAL.COMPANYCODE " & _fromClause &
                                                    _joinClause.Replace("LEFT OUTER JOIN", "RIGHT OUTER JOIN") &
                                                    "AND {0}.D_NOMKEYS.KEYNAME = {1}KeyName AND {0}.D_NOMKEYS.KEYVALUE = {0}.M_NOMINAL.NOMINAL " &
                                                    "WHERE {0}.M_NOMINAL.NOMINAL LIKE {1}CompareString AND " &
                                                    "   {0}.M_NOMINAL.COMPANYCODE = {1}CompanyCode AND " &
                                                    "   {0}.D_NOMKEYS.NOMINAL IS NULL ", _tableOwner, _parameterPrefix)
        Else
            ' The map row links keyName to the nominal by storing NOMINALID in SQSIDENTITY and
            ' NOMINAL_OBJECTID in OBJECTID, with the nominal code as KEYVALUE. Existing rows are
            ' matched on key name, OBJECTID and nominal, not on value.
            _command.CommandText = String.Format("INSERT INTO {0}.D_INDEXMAP " &
                                                   "   (KEYNAME, KEYVALUE, OBJECTID, SQSIDENTITY) " &
                                                   "   SELECT {1}KEYNAME, M_NOMINAL.NOMINAL, {2}, M_NOMINAL.NOMINALID " &
                                                   "   FROM {0}.M_NOMINAL " &
                                                   "   LEFT OUTER JOIN {0}.D_INDEXMAP " &
                                                   "      ON D_INDEXMAP.KEYNAME = {1}KEYNAME AND " &
                                                   "      D_INDEXMAP.OBJECTID = {2} AND " &
                                                   "      D_INDEXMAP.SQSIDENTITY = M_NOMINAL.NOMINALID " &
                                                   "WHERE M_NOMINAL.COMPANYCODE = {1}COMPANYCODE AND " &
                                                   "   M_NOMINAL.NOMINAL LIKE {1}COMPARESTRING AND " &
                                                   "   D_INDEXMAP.SQSIDENTITY IS NULL ", _tableOwner, _parameterPrefix, MKeyNameDataSource.NOMINAL_OBJECTID)
        End If
        ' Parameters are cleared first because the shared command still holds the ones from the
        ' previous call.
        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPANYCODE", _companyCode)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYNAME", keyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPARESTRING", compareString)
        ' The connection is open only for this statement and is closed in the Finally block even
        ' if the insert fails.
        Try
            _connection.Open()
            _command.ExecuteNonQuery()
        Finally
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works like the two-argument overload, but each new row gets the fixed keyValue. A nominal
    ''' counts as already keyed only when it has a row with this key name and this value; a row with
    ''' the same name and another value does not stop the insert.
    ''' </summary>
    Public Sub InsertByKeyName(ByVal keyName As String, ByVal keyValue As String, ByVal compareString As String)
        If _dreamVersion < 305 Then
            _command.CommandText = String.Format("INSERT INTO {0}.D_NOMKEYS " &
                                                    "(NOMINAL, KEYVALUE, KEYNAME, COMPANYCODE) " &
                                                    "SELECT {0}.M_NOMINAL.NOMINAL, {1}KeyValue, {1}KeyName, {0}.M_NOMINAL.COMPANYCODE " & _fromClause &
                                                    _joinClause.Replace("LEFT OUTER JOIN", "RIGHT OUTER JOIN") &
                                                    "AND {0}.D_NOMKEYS.KEYNAME = {1}KeyName AND {0}.D_NOMKEYS.KEYVALUE = {1}KeyValue " &
                                                    "WHERE {0}.M_NOMINAL.NOMINAL LIKE {1}CompareString AND " &
                                                    "   {0}.M_NOMINAL.COMPANYCODE = {1}CompanyCode AND " &
                                                    "   {0}.D_NOMKEYS.NOMINAL IS NULL ", _tableOwner, _parameterPrefix)
        Else
            _command.CommandText = String.Format("INSERT INTO {0}.D_INDEXMAP " &
                                                   "   (KEYNAME, KEYVALUE, OBJECTID, SQSIDENTITY) " &
                                                   "   SELECT {1}KEYNAME, {1}KEYVALUE, {2}, M_NOMINAL.NOMINALID " &
                                                   "   FROM {0}.M_NOMINAL " &
                                                   "   LEFT OUTER JOIN {0}.D_INDEXMAP " &
                                                   "      ON D_INDEXMAP.KEYNAME = {1}KEYNAME AND " &
                                                   "      D_INDEXMAP.KEYVALUE = {1}KEYVALUE AND " &
                                                   "      D_INDEXMAP.OBJECTID = {2} AND " &
                                                   "      D_INDEXMAP.SQSIDENTITY = M_NOMINAL.NOMINALID " &
                                                   "WHERE M_NOMINAL.NOMINAL LIKE {1}COMPARESTRING AND " &
                                                   "   M_NOMINAL.COMPANYCODE = {1}CompanyCode AND " &
                                                   "   D_INDEXMAP.SQSIDENTITY IS NULL ", _tableOwner, _parameterPrefix, MKeyNameDataSource.NOMINAL_OBJECTID)
        End If
        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPANYCODE", _companyCode)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYNAME", keyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYVALUE", keyValue)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPARESTRING", compareString)
        Try
            _connection.Open()
            _command.ExecuteNonQuery()
        Finally
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' "%" matches every key value and every nominal code, so this removes keyName from all of the
    ''' company's nominals.
    ''' </summary>
    Friend Sub DeleteByKeyName(ByVal keyName As String)
        DeleteByKeyName(keyName, "%")
    End Sub


    ''' <summary>
    ''' Passes "%" as compareString, so the value filter applies across all of the company's
    ''' nominals.
    ''' </summary>
    Friend Sub DeleteByKeyName(ByVal keyName As String, ByVal keyValue As String)
        DeleteByKeyName(keyName, keyValue, "%")
    End Sub


    ''' <summary>
    ''' Deletes the company's rows for keyName whose value matches the LIKE pattern keyValue and
    ''' whose nominal code matches compareString. For example, keyValue "%" with compareString "4%"
    ''' removes the key from every nominal starting with 4.
    ''' </summary>
    Friend Sub DeleteByKeyName(ByVal keyName As String, ByVal keyValue As String, ByVal compareString As String)
        If _dreamVersion < 305 Then
            ' Here {0} is the whole pre-formatted _fromClause, not the owner, so the text reads
            ' DELETE FROM owner.D_NOMKEYS.
            _command.CommandText = String.Format("DELETE {0} " &
                                                    "WHERE COMPANYCODE = {1}CompanyCode AND KEYNAME = {1}KeyName " &
                                                    "AND KEYVALUE LIKE {1}KeyValue " &
                                                    "AND NOMINAL LIKE {1}CompareString ", _fromClause, _parameterPrefix)
        Else
            ' Filtering by company and nominal code needs M_NOMINAL, so the map rows are deleted
            ' through an inner join of SQSIDENTITY to NOMINALID, using a DELETE ... FROM ... JOIN
            ' form.
            _command.CommandText = String.Format("DELETE D_INDEXMAP FROM {0}.D_INDEXMAP " &
                                                  "INNER JOIN {0}.M_NOMINAL ON M_NOMINAL.NOMINALID = D_INDEXMAP.SQSIDENTITY " &
                                                  "WHERE M_NOMINAL.COMPANYCODE = {1}COMPANYCODE AND M_NOMINAL.NOMINAL LIKE {1}COMPARESTRING AND " &
                                                  "D_INDEXMAP.KEYNAME = {1}KEYNAME AND D_INDEXMAP.KEYVALUE LIKE {1}KEYVALUE ", _tableOwner, _parameterPrefix)
        End If
        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPANYCODE", _companyCode)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYNAME", keyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KEYVALUE", keyValue)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "COMPARESTRING", compareString)
        Try
            _connection.Open()
            _command.ExecuteNonQuery()
        Finally
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
    End Sub


End Class
