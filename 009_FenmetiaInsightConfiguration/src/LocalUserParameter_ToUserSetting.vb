' Maps a local user parameter to a connection-scoped user setting.
Namespace Fenmetia.Insight.Configuration
Module LocalUserParameter_ToUserSetting

    <Runtime.CompilerServices.Extension()>
    Friend Function ToUserSetting(localUserParameter As LocalUserParameter) As UserSetting
        ' Blank or whitespace values give Nothing, so callers must check the result before using
        ' it.
        If Not String.IsNullOrWhiteSpace(localUserParameter.Value) Then
            Return New UserSetting With {.Context = $"Connection-{localUserParameter.ConnectionNo}", .Name = localUserParameter.Name, .Value = localUserParameter.Value}
        Else
            Return Nothing
        End If
    End Function

End Module
End Namespace
