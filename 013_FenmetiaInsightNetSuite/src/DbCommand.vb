Imports System.Data

''' <summary>
''' Gives any IDbCommand a one-call way to attach a named parameter built by the command's own
''' provider.
''' </summary>
Public Module DbCommand
    <System.Runtime.CompilerServices.Extension>
    Public Sub AddParameter(ByVal command As IDbCommand, ByVal name As String, value As Object)
        ' Add parameter to SQL command object
        Dim param As IDbDataParameter = command.CreateParameter
        param.ParameterName = name
        param.Value = value
        ' CreateParameter does not attach the parameter, so this add is required.
        command.Parameters.Add(param)
    End Sub
End Module
