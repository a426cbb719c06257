''' <summary>
''' Builds a parameter through the command itself, names it prefix plus name, sets its value and
''' attaches it to that command.
''' </summary>
Friend Class CommandManager

    Friend Shared Sub AddParamWithValue(dBCommand As IDbCommand, parameterPrefix As String, name As String, value As Object)
        Dim vParam As IDataParameter = dBCommand.CreateParameter
        ' Nothing is inserted between the parts, so prefix "@" and name "id" give "@id".
        vParam.ParameterName = parameterPrefix & name
        vParam.Value = value
        dBCommand.Parameters.Add(vParam)
    End Sub
End Class
