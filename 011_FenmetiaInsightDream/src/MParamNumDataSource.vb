' Reads one integer setting: the PARAMVALUE of the M_PARAMNUMS row whose PARAMKEY is 0. It uses
' one command kept for the life of the instance. The connection is opened per call and closed
' again either by the reader's CloseConnection behaviour or by GetDataReader when the execute
' fails.
Imports Fenmetia.Insight.Configuration

Friend Class MParamNumDataSource
    Private Property _connection As Data.IDbConnection
    Private Property _command As Data.IDbCommand

    Private _selectClause As String
    Private _fromClause As String = "FROM {0}.M_PARAMNUMS "
    Private _primaryWhereClause As String = "WHERE {0}.M_PARAMNUMS.PARAMKEY = @ParamKey "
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
    ''' Closes the connection here when ExecuteReader throws, since no reader then exists to close
    ''' it.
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
    ''' Returns 0 when no row has key 0, and a NULL PARAMVALUE makes CInt throw. Parameters are
    ''' cleared first because the command is reused across calls.
    ''' </summary>
    Friend Function GetDreamVersion() As Integer
        Me._command.CommandText = "SELECT PARAMVALUE " & Me._fromClause & Me._primaryWhereClause
        Me._command.Parameters.Clear()
        AddParamWithValue(Me._command, Me._parameterPrefix, "ParamKey", 0)
        Using reader As IDataReader = Me.GetDataReader(Me._command)
            If Not reader.Read() Then
                Return 0
            Else
                Return CInt(reader.Item(0))
            End If
        End Using
    End Function
End Class
