Namespace Fenmetia.Insight
''' <summary>
''' PromptUser is 0, the default of an unset value. Quick and Full record which mode ran.
''' </summary>
Public Enum IntegrationRefreshMode
    ''' <summary>
    ''' Workbook is refreshed by quick mode or full mode depending on the users set preference.
    ''' </summary>
    ''' <remarks>
    ''' Set using <see cref="Fenmetia.Insight.Configuration.VolatilePreferences.IntegrationRefreshMode" />
    ''' </remarks>
    PromptUser

    ''' <summary>
    ''' Workbook was refreshed by Quick Mode.
    ''' </summary>
    Quick

    ''' <summary>
    ''' Workbook was refreshed by Full Mode.
    ''' </summary>
    Full

End Enum
End Namespace
