' Contract for user settings keyed by context and name, with Load and Save for persistence and a
' nullable last-modified time.
Namespace Fenmetia.Insight.Configuration
Public Interface IUserSettingsRepository
    ReadOnly Property LastModified As DateTime?

    Sub Add(ByVal userSetting As UserSetting)
    Sub AddOrUpdate(ByVal userSetting As UserSetting)
    Sub Load()
    Sub Save()
    Function [Get](ByVal context As String, ByVal name As String) As UserSetting
End Interface
End Namespace
