' Turns stored credentials into user settings, grouped by connection context.
Namespace Fenmetia.Insight.Configuration
Module IEnumerable_OfUsernamePassword

    <Runtime.CompilerServices.Extension()>
    Friend Function ToUserSettings(usernamePasswords As IEnumerable(Of UsernamePassword)) As IEnumerable(Of UserSetting)
        Dim settings As New List(Of UserSetting)

        For Each credential In usernamePasswords
            ' A ConnectionNo of "Auto" becomes context "Automation"; "3" becomes "Connection-3".
            Dim contextName As String = If(credential.ConnectionNo = "Auto", "Automation", $"Connection-{credential.ConnectionNo}")
            ' Blank or whitespace values are skipped, so one credential gives zero, one or two
            ' settings.
            If Not String.IsNullOrWhiteSpace(credential.Username) Then
                Dim usernameSetting As New UserSetting With {.Context = contextName, .Name = "UserName", .Value = credential.Username}
                settings.Add(usernameSetting)
            End If

            If Not String.IsNullOrWhiteSpace(credential.GetDecryptedPassword) Then
                ' The password is stored in its decrypted form and marked with TripleDES as its
                ' encryption algorithm.
                Dim passwordSetting As New UserSetting With {.Context = contextName, .Name = "Password", .EncryptionAlgorithm = EncryptionAlgorithm.TripleDES, .Value = credential.GetDecryptedPassword}
                settings.Add(passwordSetting)
            End If
        Next

        Return settings
    End Function

End Module
End Namespace
