''' <summary>
''' The macros of a try in the host (host/InsightHost) behind the licence check: the host loads this
''' assembly with -a and registers them by name, as it registers the add-ins' macros, so a script's
''' `run ActivateBehindTheLicenceCheck` activates the add-in the host started.
''' </summary>
Public NotInheritable Class HostMacros

    ''' <summary>Loads the configuration the registry names (as -setup writes it) and does what activation does after the licence check.</summary>
    Public Shared Sub ActivateBehindTheLicenceCheck()
        ConfigurationManager.Load()
        AddIn.ActivateAfterTheCheck()
    End Sub

End Class
