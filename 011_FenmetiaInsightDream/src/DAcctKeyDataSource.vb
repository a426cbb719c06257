' Reads, inserts and deletes account key assignments, choosing one of two database layouts from
' the version number read at construction. Below 305 it works on the D_ACCTKEYS table. From 305 on
' it works on D_INDEXITEMS and D_INDEXMAP joined to M_ACCOUNT. The constructor fixes the SQL
' clauses for that layout and fills in the table owner. Each public method then writes its SQL
' into the one shared command, clears and rebinds its parameters, and opens the shared connection
' only for that call. The where clause is state shared between calls: GetCollectionByKeyName sets
' it, the insert and delete methods reset it, and GetCollection reuses whatever is left.
Imports Fenmetia.Insight.Configuration

Friend Class DAcctKeyDataSource
    Private Property _connection As System.Data.IDbConnection
    Private Property _command As System.Data.IDbCommand
    ''' <summary>
    ''' Read once in the constructor; every query, insert and delete branches on whether it is below
    ''' 305.
    ''' </summary>
    Private _dreamVersion As Integer

    ''' <summary>
    ''' Clause templates for the pre-305 layout; {0} is the table owner, which the constructor fills
    ''' in.
    ''' </summary>
    Private _selectClause As String = "SELECT {0}.D_ACCTKEYS.LEDGER, {0}.D_ACCTKEYS.ACCOUNT, {0}.D_ACCTKEYS.KEYVALUE, {0}.D_ACCTKEYS.KEYNAME, {0}.M_ACCOUNT.TITLE "
    Private _fromClause As String = "FROM {0}.D_ACCTKEYS "
    Private _joinClause As String = "LEFT OUTER JOIN {0}.M_ACCOUNT ON {0}.M_ACCOUNT.ACCOUNT = {0}.D_ACCTKEYS.ACCOUNT AND {0}.M_ACCOUNT.LEDGER = {0}.D_ACCTKEYS.LEDGER "
    Private _orderByClause As String = "ORDER BY {0}.D_ACCTKEYS.LEDGER, {0}.D_ACCTKEYS.ACCOUNT "
    Private _primaryWhereClause As String = "WHERE KEYNAME = @KeyName "
    ''' <summary>
    ''' Stays Nothing until GetCollectionByKeyName sets it; the insert and delete methods set it
    ''' back to Nothing, which makes GetCollection list every key.
    ''' </summary>
    Private _whereClause As String
    Private _groupByClause As String
    Private _parameterPrefix As String
    Private _tableOwner As String

    Friend Sub New(connection As Configuration.Connection)
        ' Construction stops without a TableOwner parameter, because every clause is qualified
        ' with it.
        Dim tableOwnerParam As IParameter = connection.Parameters.Item("TableOwner")
        If tableOwnerParam Is Nothing Then
            Throw New Exception("TableOwner not set.")
        End If
        Me._tableOwner = tableOwnerParam.DefaultValue
        Me._dreamVersion = DreamHelper.DreamVersion(connection)
        ' The layout is swapped before the String.Format calls below, so the owner is filled into
        ' whichever set of clauses is active. Swapping afterwards would leave raw {0} placeholders
        ' in the SQL.
        If Me._dreamVersion >= 305 Then
            Me._selectClause = "SELECT M_ACCOUNT.LEDGER, M_ACCOUNT.ACCOUNT, D_INDEXITEMS.KEYNAME, D_INDEXITEMS.KEYVALUE, M_ACCOUNT.TITLE "
            Me._fromClause = "FROM {0}.D_INDEXITEMS "
            ' From 305 on, keys are D_INDEXITEMS rows linked through D_INDEXMAP to an account by
            ' ACCOUNTID. The left joins keep items with no mapped account, and those items read
            ' back with an empty ledger, account and title.
            Me._joinClause = "LEFT OUTER JOIN {0}.D_INDEXMAP " &
                "ON D_INDEXMAP.KEYNAME = D_INDEXITEMS.KEYNAME " &
                "AND D_INDEXMAP.KEYVALUE = D_INDEXITEMS.KEYVALUE " &
                "AND D_INDEXMAP.OBJECTID = D_INDEXITEMS.OBJECTID " &
                "LEFT OUTER JOIN {0}.M_ACCOUNT ON M_ACCOUNT.ACCOUNTID = D_INDEXMAP.SQSIDENTITY "
            Me._orderByClause = "ORDER BY M_ACCOUNT.LEDGER, M_ACCOUNT.ACCOUNT "
            Me._primaryWhereClause = "WHERE D_INDEXITEMS.OBJECTID = 1003 AND D_INDEXITEMS.KEYNAME = @KEYNAME "
        End If

        ' One connection and one command are created here and reused by every method, so calls
        ' that overlap on one instance would overwrite each other's command text and parameters.
        Me._connection = connection.GetDBConnection()
        Me._command = Me._connection.CreateCommand()

        Me._fromClause = String.Format(Me._fromClause, Me._tableOwner)
        Me._joinClause = String.Format(Me._joinClause, Me._tableOwner)
        Me._selectClause = String.Format(Me._selectClause, Me._tableOwner)
        Me._orderByClause = String.Format(Me._orderByClause, Me._tableOwner)
        ' Placed before each parameter name in the SQL that the query, insert and delete methods
        ' build.
        Me._parameterPrefix = connection.DataProvider.ParameterPrefix

    End Sub

    ''' <summary>
    ''' Opens the shared connection. CommandBehavior.CloseConnection makes closing the returned
    ''' reader close the connection too, so the caller must close the reader.
    ''' </summary>
    Private Function GetDataReader(command As Data.IDbCommand) As Data.IDataReader
        Me._connection.Open()
        Return command.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Friend Function GetCollection() As DAcctKeyCollection
        ' _whereClause and the command parameters are left as the last GetCollectionByKeyName set
        ' them, until an insert or delete clears the clause. While it is Nothing all keys are listed.
        Me._command.CommandText = (Me._selectClause & Me._fromClause & Me._joinClause & Me._whereClause & Me._orderByClause)
        Return Me.GetCollection(Me._command)
    End Function

    ''' <summary>
    ''' The LIKE pattern "%" lists every value of the key name.
    ''' </summary>
    Friend Function GetCollectionByKeyName(keyName As String) As DAcctKeyCollection
        Return GetCollectionByKeyName(keyName, "%")
    End Function

    ''' <summary>
    ''' keyValue is a LIKE pattern. For example, keyName "REGION" with keyValue "N%" returns every
    ''' REGION key whose value starts with N, ordered by ledger and then account.
    ''' </summary>
    Friend Function GetCollectionByKeyName(keyName As String, keyValue As String) As DAcctKeyCollection
        If Me._dreamVersion < 305 Then
            Me._whereClause = String.Format("WHERE D_ACCTKEYS.KEYNAME = {0}KeyName AND D_ACCTKEYS.KEYVALUE LIKE {0}KeyValue ", Me._parameterPrefix)
        Else
            Me._whereClause = String.Format("WHERE D_INDEXITEMS.KEYNAME = {0}KeyName AND D_INDEXITEMS.KEYVALUE LIKE {0}KeyValue ", Me._parameterPrefix)
        End If

        Me._command.CommandText = (Me._selectClause & Me._fromClause & Me._joinClause & Me._whereClause & Me._orderByClause)

        ' Cleared first, so parameters left by an earlier call are not sent with this query.
        Me._command.Parameters.Clear()
        AddParamWithValue(Me._command, Me._parameterPrefix, "KeyName", keyName)
        AddParamWithValue(Me._command, Me._parameterPrefix, "KeyValue", keyValue)
        Return Me.GetCollection(Me._command)

    End Function

    ''' <summary>
    ''' Maps each row to a DAcctKey by column name. ToString turns a DBNull into an empty string,
    ''' for example TITLE when the outer join finds no account.
    ''' </summary>
    Private Function GetCollection(dBCommand As Data.IDbCommand) As DAcctKeyCollection
        Dim reader As Data.IDataReader = Nothing
        Dim collection As New DAcctKeyCollection
        Try
        reader = Me.GetDataReader(dBCommand)
        Do While (reader.Read)
            Dim nextKey As New DAcctKey

            nextKey.Account = reader("ACCOUNT").ToString
            nextKey.KeyName = reader("KEYNAME").ToString
            nextKey.KeyValue = reader("KEYVALUE").ToString
            nextKey.Ledger = reader("LEDGER").ToString
            nextKey.Title = reader("TITLE").ToString

            collection.Add(nextKey)
        Loop

        Finally
        ' Closing the reader also closes the connection through CloseConnection. The state check
        ' covers an ExecuteReader failure after the connection was opened, when no reader exists.
        If reader IsNot Nothing Then reader.Close()
        If Me._connection.State = ConnectionState.Open Then Me._connection.Close()
        End Try
        Return collection
    End Function

    ''' <summary>
    ''' Gives a key named keyName to every account whose code matches compareString and that has no
    ''' key of this name yet; the key value is the account code itself. Existing keys are left
    ''' alone, so repeated calls add only accounts that are new.
    ''' </summary>
    Public Sub InsertByKeyName(keyName As String, compareString As String)


        If (Me._dreamVersion < 305) Then
            ' Turning the left join into a right join keeps every M_ACCOUNT row, with the key name
            ' added to the join condition. D_ACCTKEYS.ACCOUNT IS NULL then picks the accounts that
            ' lack that key, and the M_KEYS join limits them to ledgers where the key name is
            ' defined.
            Me._command.CommandText = String.Format("INSERT INTO {0}.D_ACCTKEYS " &
                    "(ACCOUNT, KEYVALUE, KEYNAME, LEDGER) " &
                    "SELECT {0}.M_ACCOUNT.ACCOUNT, {0}.M_ACCOUNT.ACCOUNT, {1}KEYNAME, {0}.M_ACCOUNT.LEDGER " &
                    Me._fromClause & Me._joinClause.Replace("LEFT OUTER JOIN", "RIGHT OUTER JOIN") & "AND {0}.D_ACCTKEYS.KEYNAME = {1}KeyName " &
                    "INNER JOIN {0}.M_KEYS ON {0}.M_KEYS.KEYNAME = {1}KeyName AND {0}.M_KEYS.LEDGER = {0}.M_ACCOUNT.LEDGER " &
                    "WHERE {0}.M_ACCOUNT.ACCOUNT LIKE {1}COMPARESTRING AND " &
                    "   {0}.D_ACCTKEYS.ACCOUNT IS NULL ", _tableOwner, _parameterPrefix)
        Else
            ' M_INDICES rows for the key name choose the accounts. A row with FIELDID 2066 pairs
            ' only with accounts whose ledger equals its FIELDVALUE, while any other FIELDID pairs
            ' with every account. The left join on D_INDEXMAP with SQSIDENTITY IS NULL drops
            ' accounts already mapped to the key.
            Me._command.CommandText = String.Format("INSERT INTO {0}.D_INDEXMAP " &
                    "   (KEYNAME, KEYVALUE, OBJECTID, SQSIDENTITY) " &
                    "   SELECT M_INDICES.KEYNAME, M_ACCOUNT.ACCOUNT, M_INDICES.OBJECTID, M_ACCOUNT.ACCOUNTID   " &
                    "FROM {0}.M_INDICES " &
                    "   INNER JOIN {0}.M_ACCOUNT " &
                    "       ON (M_INDICES.FIELDID = 2066 AND " &
                    "          M_ACCOUNT.LEDGER = M_INDICES.FIELDVALUE) OR " &
                    "         M_INDICES.FIELDID <> 2066 " &
                    "   LEFT OUTER JOIN {0}.D_INDEXMAP " &
                    "      ON D_INDEXMAP.KEYNAME = M_INDICES.KEYNAME AND " &
                    "      D_INDEXMAP.OBJECTID = M_INDICES.OBJECTID AND " &
                    "      D_INDEXMAP.SQSIDENTITY = M_ACCOUNT.ACCOUNTID " &
                    "WHERE " &
                    "   M_INDICES.KEYNAME = {1}KEYNAME AND " &
                    "   M_ACCOUNT.ACCOUNT LIKE {1}COMPARESTRING AND " &
                    "   D_INDEXMAP.SQSIDENTITY IS NULL ", _tableOwner, _parameterPrefix)
        End If
        Me._command.Parameters.Clear()
        ' Resets the shared filter, so a later GetCollection() lists all keys.
        Me._whereClause = Nothing
        AddParamWithValue(Me._command, _parameterPrefix, "KEYNAME", keyName)
        AddParamWithValue(Me._command, _parameterPrefix, "COMPARESTRING", compareString)

        ' The connection is open only while the statement runs and is closed even when the
        ' statement fails.
        Try
            Me._connection.Open()
            Me._command.ExecuteNonQuery()
        Finally
            If Me._connection.State = ConnectionState.Open Then
                Me._connection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Works like the two-argument overload but stores keyValue for every matching account. The
    ''' existence check also compares the value, so an account that holds this key with a different
    ''' value still gets the new one.
    ''' </summary>
    Public Sub InsertByKeyName(keyName As String, keyValue As String, compareString As String)

        If Me._dreamVersion < 305 Then
            Me._command.CommandText = String.Format("INSERT INTO {0}.D_ACCTKEYS " &
            "(ACCOUNT, KEYVALUE, KEYNAME, LEDGER) " &
            "SELECT {0}.M_ACCOUNT.ACCOUNT, {1}KEYVALUE, {1}KEYNAME, {0}.M_ACCOUNT.LEDGER " &
            Me._fromClause & Me._joinClause.Replace("LEFT OUTER JOIN", "RIGHT OUTER JOIN") & "AND {0}.D_ACCTKEYS.KEYNAME = {1}KeyName " &
            "AND {0}.D_ACCTKEYS.KEYVALUE = {1}KeyValue " &
            "INNER JOIN {0}.M_KEYS ON {0}.M_KEYS.KEYNAME = {1}KeyName AND {0}.M_KEYS.LEDGER = {0}.M_ACCOUNT.LEDGER " &
            "WHERE {0}.M_ACCOUNT.ACCOUNT LIKE {1}COMPARESTRING AND " &
            "   {0}.D_ACCTKEYS .ACCOUNT IS NULL ", _tableOwner, _parameterPrefix)
        Else
            Me._command.CommandText = String.Format("INSERT INTO {0}.D_INDEXMAP " &
                    "   (KEYNAME, KEYVALUE, OBJECTID, SQSIDENTITY) " &
                    "   SELECT M_INDICES.KEYNAME, {1}KEYVALUE, M_INDICES.OBJECTID, M_ACCOUNT.ACCOUNTID    " &
                    "FROM {0}.M_INDICES " &
                    "   INNER JOIN {0}.M_ACCOUNT " &
                    "       ON (M_INDICES.FIELDID = 2066 AND " &
                    "          M_ACCOUNT.LEDGER = M_INDICES.FIELDVALUE) OR " &
                    "          M_INDICES.FIELDID <> 2066 " &
                    "   LEFT OUTER JOIN {0}.D_INDEXMAP " &
                    "      ON D_INDEXMAP.KEYNAME = M_INDICES.KEYNAME AND " &
                    "      D_INDEXMAP.KEYVALUE = {1}KEYVALUE AND " &
                    "      D_INDEXMAP.OBJECTID = M_INDICES.OBJECTID AND " &
                    "      D_INDEXMAP.SQSIDENTITY = M_ACCOUNT.ACCOUNTID " &
                    "WHERE " &
                    "   M_INDICES.KEYNAME = {1}KEYNAME AND " &
                    "   M_ACCOUNT.ACCOUNT LIKE {1}COMPARESTRING AND " &
                    "   D_INDEXMAP.SQSIDENTITY IS NULL ", _tableOwner, _parameterPrefix)
        End If


        Me._command.Parameters.Clear()
        Me._whereClause = Nothing
        AddParamWithValue(Me._command, _parameterPrefix, "KEYNAME", keyName)
        AddParamWithValue(Me._command, _parameterPrefix, "KEYVALUE", keyValue)
        AddParamWithValue(Me._command, _parameterPrefix, "COMPARESTRING", compareString)

        Try
            Me._connection.Open()
            Me._command.ExecuteNonQuery()
        Finally
            If Me._connection.State = ConnectionState.Open Then
                Me._connection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A "%" key value and, through the next overload, a "%" account pattern remove the key name
    ''' from every account.
    ''' </summary>
    Friend Sub DeleteByKeyName(keyName As String)
        DeleteByKeyName(keyName, "%")
    End Sub

    Friend Sub DeleteByKeyName(keyName As String, keyValue As String)
        DeleteByKeyName(keyName, keyValue, "%")
    End Sub

    ''' <summary>
    ''' Key name must match exactly, while keyValue and compareString are LIKE patterns on the
    ''' key value and the account code.
    ''' </summary>
    Public Sub DeleteByKeyName(keyName As String, keyValue As String, compareString As String)

        ' Before 305, rows are deleted from D_ACCTKEYS directly. From 305 on, D_INDEXMAP rows are
        ' deleted through an inner join on M_ACCOUNT, so mappings whose SQSIDENTITY matches no
        ' account are not removed.
        If Me._dreamVersion < 305 Then
            Me._command.CommandText = String.Format("DELETE FROM {0}.D_ACCTKEYS " &
                    "WHERE D_ACCTKEYS.ACCOUNT LIKE {1}COMPARESTRING AND " &
                    "   D_ACCTKEYS.KEYNAME = {1}KEYNAME AND " &
                    "   D_ACCTKEYS.KEYVALUE LIKE {1}KEYVALUE ", _tableOwner, _parameterPrefix)
        Else
            Me._command.CommandText = String.Format("DELETE D_INDEXMAP FROM {0}.D_INDEXMAP " &
                    "INNER JOIN {0}.M_ACCOUNT " &
                    "   ON M_ACCOUNT.ACCOUNTID = D_INDEXMAP.SQSIDENTITY " &
                    "WHERE " &
                    "   M_ACCOUNT.ACCOUNT LIKE {1}COMPARESTRING AND " &
                    "   D_INDEXMAP.KEYNAME = {1}KEYNAME AND " &
                    "   D_INDEXMAP.KEYVALUE LIKE {1}KEYVALUE ", _tableOwner, _parameterPrefix)
        End If


        Me._command.Parameters.Clear()
        Me._whereClause = Nothing
        AddParamWithValue(Me._command, _parameterPrefix, "KEYNAME", keyName)
        AddParamWithValue(Me._command, _parameterPrefix, "KEYVALUE", keyValue)
        AddParamWithValue(Me._command, _parameterPrefix, "COMPARESTRING", compareString)

        Try
            Me._connection.Open()
            Me._command.ExecuteNonQuery()
        Finally
            If Me._connection.State = ConnectionState.Open Then
                Me._connection.Close()
            End If
        End Try

    End Sub

End Class

''' <summary>
''' Typed list of XKey with no members of its own.
''' </summary>
Class XKeyCollection
    Inherits List(Of XKey)
End Class

''' <summary>
''' Typed list of XKeyFormula with no members of its own.
''' </summary>
Class XKeyFormulaCollection
    Inherits List(Of XKeyFormula)

End Class
