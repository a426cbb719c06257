Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' My.Settings: the project's settings (the web-service URL), overridable in the host's
    ''' app.config under applicationSettings/Fenmetia.Insight.NetSuite.My.MySettings.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Fenmetia.Insight.NetSuite.My.MySettings
            Get
                Return Global.Fenmetia.Insight.NetSuite.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
