' Contract for automation settings, and for settings kept per connection number, read and written
' by name, with Load and Save around them; when the encryptionAlgorithm argument is omitted, a
' value is added with None.
Namespace Fenmetia.Insight.Configuration
Public Interface IUserSettingsService
    Sub AddAutomationSetting(ByVal name As String, ByVal value As String, Optional encryptionAlgorithm As EncryptionAlgorithm = EncryptionAlgorithm.None)
    Sub AddConnectionSetting(ByVal connectionNo As Integer, ByVal name As String, ByVal value As String, Optional encryptionAlgorithm As EncryptionAlgorithm = EncryptionAlgorithm.None)
    Sub Load()
    Sub Save()
    Function GetAutomationSetting(ByVal name As String) As String
    Function GetConnectionSetting(ByVal connectionNo As Integer, ByVal name As String) As String
End Interface
End Namespace
