Imports System.Configuration

' The add-in's user settings (which events the event viewer shows), kept per user by the .NET
' settings provider. In Fenmetia.Insight.My for the reason given in Resources.vb.
Namespace Fenmetia.Insight.My

    ''' <summary>
    ''' ApplicationSettingsBase finds each setting by reflection on the properties that carry a
    ''' scope attribute. The string passed to the indexer must therefore equal the property's name,
    ''' or the lookup throws.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' A single instance shared by the whole add-in. Synchronized wraps it so that reads and
        ''' writes from several threads are serialised. Changes persist only once Save is called on
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _default As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return _default
            End Get
        End Property

        ''' <summary>
        ''' The default is given as text and converted to Boolean. It applies until the user's own
        ''' value is saved.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property EventLogShowError As Boolean
            Get
                Return CBool(Me("EventLogShowError"))
            End Get
            Set(value As Boolean)
                Me("EventLogShowError") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property EventLogShowQuery As Boolean
            Get
                Return CBool(Me("EventLogShowQuery"))
            End Get
            Set(value As Boolean)
                Me("EventLogShowQuery") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property EventLogShowConfiguration As Boolean
            Get
                Return CBool(Me("EventLogShowConfiguration"))
            End Get
            Set(value As Boolean)
                Me("EventLogShowConfiguration") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property EventLogShowSystem As Boolean
            Get
                Return CBool(Me("EventLogShowSystem"))
            End Get
            Set(value As Boolean)
                Me("EventLogShowSystem") = value
            End Set
        End Property

        ''' <summary>
        ''' Verbose events are the only category that starts hidden; every other category defaults
        ''' to True.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("False")>
        Public Property EventLogShowVerbose As Boolean
            Get
                Return CBool(Me("EventLogShowVerbose"))
            End Get
            Set(value As Boolean)
                Me("EventLogShowVerbose") = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' My.Settings, My.Application and My.Computer as the add-in's files (in Fenmetia.Insight)
    ''' reach them.
    ''' </summary>
    <HideModuleName()>
    Friend Module MyProjectItems

        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the project's global My namespace, reached with Global. because the
        ''' enclosing Fenmetia.Insight.My namespace shadows it.
        ''' </summary>
        Friend ReadOnly Property Application As Global.My.MyApplication
            Get
                Return Global.My.MyProject.Application
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.My.MyComputer
            Get
                Return Global.My.MyProject.Computer
            End Get
        End Property

    End Module

End Namespace
