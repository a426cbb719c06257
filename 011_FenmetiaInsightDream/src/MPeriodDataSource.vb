' Checks whether a year code and period exist in M_PERIOD by counting the matching rows, with the
' table qualified by the TableOwner parameter. One command is kept and reused. Its parameters are
' cleared and rebound on each call, and the connection is open only while the reader is in use.
Imports Fenmetia.Insight.Configuration

Friend Class MPeriodDataSource
    Private Property _connection As Data.IDbConnection
    Private Property _command As Data.IDbCommand

    Private _selectClause As String
    Private _fromClause As String = "FROM {0}.M_PERIOD "
    Private _primaryWhereClause As String = "WHERE {0}.M_PERIOD.YEARCODE = @YearCode AND PERIOD = @Period "
    Private _orderByClause As String
    Private _whereClause As String
    Private _joinClause As String
    Private _groupByClause As String
    Private _tableOwner As String
    Private _parameterPrefix As String

    Friend Sub New(connection As Fenmetia.Insight.Configuration.Connection)
        Dim tableOwnerParam As IParameter = connection.Parameters.Item("TableOwner")
        If (tableOwnerParam Is Nothing) Then
            Throw New Exception("TableOwner not set.")
        End If
        Me._tableOwner = tableOwnerParam.DefaultValue
        Me._parameterPrefix = connection.DataProvider.ParameterPrefix

        Me._connection = connection.GetDBConnection()
        Me._command = Me._connection.CreateCommand()

        Me._fromClause = String.Format(Me._fromClause, Me._tableOwner)
        Me._primaryWhereClause = String.Format(Me._primaryWhereClause, Me._tableOwner)

    End Sub

    ''' <summary>
    ''' When ExecuteReader fails, the connection is closed here, because no reader exists to close
    ''' it through CloseConnection.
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
    ''' Both values must match. For example, a year code with period "3" returns 1 if that row
    ''' exists and 0 if not, and the period is compared as the string passed in. Disposing the
    ''' reader closes the connection.
    ''' </summary>
    Friend Function GetCount(yearCode As String, period As String) As Integer
        Me._command.CommandText = "SELECT COUNT(1) " & Me._fromClause & Me._primaryWhereClause

        Me._command.Parameters.Clear()
        AddParamWithValue(Me._command, Me._parameterPrefix, "YearCode", yearCode)
        AddParamWithValue(Me._command, Me._parameterPrefix, "Period", period)
        Using reader As IDataReader = Me.GetDataReader(Me._command)
            If (reader.Read()) Then
                Return CInt(reader.Item(0))
            Else
                Return 0
            End If
        End Using
    End Function
End Class
