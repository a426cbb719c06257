' Counts how many M_BUDGET rows carry a given budget code, with the table name qualified by the
' TableOwner connection parameter. Each count builds a new command on the one stored connection.
' That connection is opened for the read and closed again when the reader is disposed.
Imports Fenmetia.Insight.Configuration

Friend Class MBudgetDataSource
    Private Property _connection As IDbConnection

    Private _selectClause As String = "SELECT BUDGETCODE, TITLE, ACCESS "
    Private _fromClause As String = "FROM {0}.M_BUDGET "
    Private _primaryWhereClause As String = "WHERE {0}.M_BUDGET.BUDGETCODE = @BudgetCode "
    Private _orderByClause As String
    Private _whereClause As String
    Private _joinClause As String
    Private _groupByClause As String
    Private _tableOwner As String
    Private _parameterPrefix As String

    Friend Sub New(connection As Configuration.Connection)
        Dim tableOwnerParam As IParameter = connection.Parameters.Item("TableOwner")
        If tableOwnerParam Is Nothing Then
            Throw New Exception("TableOwner not set.")
        End If
        Me._tableOwner = tableOwnerParam.DefaultValue
        Me._parameterPrefix = connection.DataProvider.ParameterPrefix

        Me._connection = connection.GetDBConnection()
        Me._fromClause = String.Format(Me._fromClause, Me._tableOwner)
        Me._primaryWhereClause = String.Format(Me._primaryWhereClause, Me._tableOwner)
    End Sub

    ''' <summary>
    ''' If ExecuteReader throws, no reader exists to close the connection through CloseConnection,
    ''' so the connection is closed here before the error is rethrown.
    ''' </summary>
    Private Function GetDataReader(command As Data.IDbCommand) As Data.IDataReader
        Me._connection.Open()
        Try
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            Me._connection.Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' COUNT(1) yields a single row, so the result is 0 when no row has the code and 1 when one row
    ''' has it. Disposing the reader at the end of the Using block closes the connection.
    ''' </summary>
    Friend Function GetCount(budgetCode As String) As Integer
        Dim command As IDbCommand = Me._connection.CreateCommand()
        command.CommandText = "SELECT COUNT(1) " & Me._fromClause & _primaryWhereClause
        AddParamWithValue(command, Me._parameterPrefix, "BudgetCode", budgetCode)
        Using reader As IDataReader = Me.GetDataReader(command)
            If reader.Read() Then
                Return CInt(reader(0))
            Else
                Return 0
            End If
        End Using
    End Function

End Class
