Namespace My

    ''' <summary>
    ''' The settings set in the applicationSettings section of the configuration file the program
    ''' runs with (the add-in's .config), as .NET's settings provider reads them. Mono's provider
    ''' does not read that file's section for a library, so the values given there are taken here.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings

        Protected Overrides Sub OnSettingsLoaded(sender As Object, e As Global.System.Configuration.SettingsLoadedEventArgs)
            MyBase.OnSettingsLoaded(sender, e)
            Dim section = TryCast(Global.System.Configuration.ConfigurationManager.GetSection("applicationSettings/" & GetType(MySettings).FullName), Global.System.Configuration.ClientSettingsSection)
            If section Is Nothing Then Return
            For Each setting As Global.System.Configuration.SettingElement In section.Settings
                If Properties(setting.Name) IsNot Nothing Then Me(setting.Name) = setting.Value.ValueXml.InnerText
            Next
        End Sub

    End Class
End Namespace
