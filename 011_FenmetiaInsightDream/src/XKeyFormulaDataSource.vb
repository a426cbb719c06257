' Reads and maintains rows of X_KEYFORMULA, each identified by key name, key value and formula
' number, through a connection and command the instance keeps. The constructor stamps the table
' owner into the from fragment and the provider's parameter prefix into the key filter. Each
' method then builds its SQL from those fragments plus prefixed parameters. Writes reuse the
' shared command, clear its parameters first, open the connection and close it in Finally. Reads
' go through GetDataReader and close the connection by closing the reader. GetCollectionByKeyName
' alone builds a fresh command, leaving the shared command's text and parameters untouched.
#Region "Imports"

Imports Fenmetia.Insight.Configuration
#End Region

Friend Class XKeyFormulaDataSource

#Region "Private Variables"

    Private WithEvents _connection As IDbConnection
    Private WithEvents _command As IDbCommand

    ''' <summary>
    ''' Unqualified column names are enough because these queries read only X_KEYFORMULA.
    ''' </summary>
    Private _selectClause As String = "SELECT KEYNAME, KEYVALUE, FORMULANO, FORMULAACTION, COMPARESTRING "
    Private _fromClause As String = "FROM {0}.X_KEYFORMULA "
    Private _primaryWhereClause As String = "WHERE KEYNAME = {0}KeyName AND KEYVALUE = {0}KeyValue AND FORMULANO = {0}FormulaNo "
    Private _orderByClause As String = "ORDER BY X_KEYFORMULA.KEYNAME"
    Private _whereClause As String
    Private _joinClause As String
    Private _groupByClause As String

    Private _parameterPrefix As String
    Private _tableOwner As String

#End Region

#Region "Constructor"

    Friend Sub New(connection As Configuration.Connection)
        ' Construction stops without a TableOwner parameter, because every statement is qualified
        ' with the owner.
        If Not connection.Parameters("TableOwner") Is Nothing Then
            _tableOwner = connection.Parameters("TableOwner").DefaultValue
        Else
            Throw New Exception("TableOwner not set.")
        End If

        _parameterPrefix = connection.DataProvider.ParameterPrefix

        _connection = connection.GetDBConnection
        _command = _connection.CreateCommand()

        _fromClause = String.Format(_fromClause, _tableOwner)
        _primaryWhereClause = String.Format(_primaryWhereClause, _parameterPrefix)
    End Sub

#End Region

#Region "Methods"

#Region "Private Utility Methods"

    ''' <summary>
    ''' Opens the shared connection and returns a reader that closes it when closed; on an execution
    ''' error the connection is closed before rethrowing.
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

    ''' <summary>
    ''' No filter is applied. The _whereClause that keyed reads leave set is not used here.
    ''' </summary>
    Friend Function GetCollection() As XKeyFormulaCollection
        _command.CommandText = _selectClause + _fromClause + _joinClause + _orderByClause
        _command.Parameters.Clear()
        Return GetCollection(_command)
    End Function

    Friend Function GetCountByKeyName(keyName As String) As Integer
        Dim count As Integer = 0

        ' Assigning the instance field here does not change what a later GetCollection() returns.
        _whereClause = String.Format("WHERE KEYNAME = {0}KeyName  ", _parameterPrefix)
        ' COUNT(1) always yields one row, so the zero default remains only if the reader returns
        ' nothing; the value read is converted implicitly to Integer.
        _command.CommandText = "SELECT COUNT(1) " + _fromClause + _joinClause + _whereClause

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", keyName)

        Dim reader = GetDataReader(_command)

        If reader.Read Then
            count = reader.Item(0)
        End If

        reader.Close()

        Return count
    End Function

    Friend Function GetCollectionByKeyName(keyName As String, keyValue As String) As XKeyFormulaCollection
        _whereClause = String.Format("WHERE KEYNAME = {0}KeyName AND KEYVALUE = {0}KeyValue ", _parameterPrefix)

        ' A separate command keeps the shared command's text and parameters as they were;
        ' GetDataReader still opens and closes the shared connection.
        Dim command As IDbCommand = _connection.CreateCommand()
        command.CommandText = _selectClause + _fromClause + _joinClause + _whereClause + _orderByClause

        command.Parameters.Clear()
        CommandManager.AddParamWithValue(command, _parameterPrefix, "KeyName", keyName)
        CommandManager.AddParamWithValue(command, _parameterPrefix, "KeyValue", keyValue)

        Return GetCollection(command)
    End Function

    Private Function GetCollection(ByVal dBCommand As IDbCommand) As XKeyFormulaCollection
        Dim r As IDataReader
        r = GetDataReader(dBCommand)

        Dim collection As New XKeyFormulaCollection

        ' NULL text columns become empty strings through ToString; FORMULANO is assigned without
        ' conversion and is declared NOT NULL by CreateTable.
        While r.Read()
            Dim aS7KeyFormula As New XKeyFormula
            aS7KeyFormula.CompareString = r.Item("COMPARESTRING").ToString
            aS7KeyFormula.FormulaAction = r.Item("FORMULAACTION").ToString
            aS7KeyFormula.FormulaNo = r.Item("FORMULANO")
            aS7KeyFormula.KeyName = r.Item("KEYNAME").ToString
            aS7KeyFormula.KeyValue = r.Item("KEYVALUE").ToString
            collection.Add(aS7KeyFormula)
        End While
        r.Close()

        Return collection
    End Function

#End Region

#Region "Create Methods"

    Friend Sub Add(entity As XKeyFormula)
        ' Replace turns 'FROM dbo.X_KEYFORMULA ' into 'INSERT INTO dbo.X_KEYFORMULA '; inserting a
        ' key triple that already exists fails on the unique index from CreateTable.
        _command.CommandText = _fromClause.Replace("FROM", "INSERT INTO") + _
            " (KEYNAME, KEYVALUE, FORMULANO, FORMULAACTION, COMPARESTRING) " + _
            String.Format(" VALUES ({0}KeyName, {0}KeyValue, {0}FormulaNo, {0}FormulaAction, {0}CompareString) ", _parameterPrefix)

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", entity.KeyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyValue", entity.KeyValue)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaNo", entity.FormulaNo)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaAction", entity.FormulaAction)
        ' Convert.DBNull.ToString is an empty string, so a Nothing CompareString is written as an
        ' empty string.
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "CompareString", If(entity.CompareString Is Nothing, Convert.DBNull.ToString, entity.CompareString))

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

#End Region

#Region "Update Methods"

    Friend Sub Update(entity As XKeyFormula)
        ' SET and WHERE share the KeyName, KeyValue and FormulaNo parameters, so the key columns
        ' are rewritten with the values they already match and only FORMULAACTION and
        ' COMPARESTRING actually change.
        _command.CommandText = _fromClause.Replace("FROM", "UPDATE") + _
            String.Format(" SET KEYNAME = {0}KeyName, KEYVALUE = {0}KeyValue, FORMULANO = {0}FormulaNo, FORMULAACTION = {0}FormulaAction, COMPARESTRING = {0}CompareString ", _parameterPrefix) + _
            _primaryWhereClause

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", entity.KeyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyValue", entity.KeyValue)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaNo", entity.FormulaNo)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaAction", entity.FormulaAction)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "CompareString", If(entity.CompareString Is Nothing, Convert.DBNull.ToString, entity.CompareString))

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

#End Region

#Region "Delete Methods"

    Friend Sub Delete(ByVal entity As XKeyFormula)
        ' Removes the row matched by the three-column key, e.g. 'DELETE FROM dbo.X_KEYFORMULA
        ' WHERE KEYNAME = @KeyName AND ...'.
        _command.CommandText = "DELETE " + _fromClause + _primaryWhereClause

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", entity.KeyName)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyValue", entity.KeyValue)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaNo", entity.FormulaNo)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "FormulaAction", entity.FormulaAction)
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "CompareString", If(entity.CompareString Is Nothing, Convert.DBNull.ToString, entity.CompareString))

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

    Friend Sub DeleteByKeyName(keyName As String)
        ' Removes every formula of one key name, across all key values and formula numbers.
        _command.CommandText = "DELETE " + _fromClause +
            String.Format("WHERE {0}.X_KEYFORMULA.KEYNAME = {1}KeyName ", _tableOwner, _parameterPrefix)

        _command.Parameters.Clear()
        CommandManager.AddParamWithValue(_command, _parameterPrefix, "KeyName", keyName)

        Try
            _connection.Open()
            _command.ExecuteNonQuery()

        Finally
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
    End Sub

#End Region

#Region "Create Table"

    Friend Sub CreateTable()
        ' Creates the table and, in the same batch, a unique clustered index on KEYNAME, KEYVALUE
        ' and FORMULANO, the columns Update and Delete filter on.
        _command.CommandText = "CREATE TABLE " + _tableOwner + ".X_KEYFORMULA (" +
            "  KEYNAME varchar (12) NOT NULL ," +
            "    KEYVALUE varchar (12) NOT NULL ," +
            "    FORMULANO int NOT NULL ," +
            "    FORMULAACTION varchar (1) NULL ," +
            "    COMPARESTRING varchar (50) NULL" +
            ") CREATE UNIQUE CLUSTERED INDEX X_KEYFORMULA_PK ON " + _tableOwner + ".X_KEYFORMULA (" +
            "    KEYNAME," +
            "    KEYVALUE," +
            "    FORMULANO " +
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

#End Region

End Class
