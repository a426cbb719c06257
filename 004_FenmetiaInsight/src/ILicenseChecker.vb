' Defines per-connection license checking: starting it, reading or clearing the connection's last
' error, asking whether it started, and stopping everything.
Imports Fenmetia.Insight.Configuration

Public Interface ILicenseChecker
    Sub Start(ByVal connection As Connection)
    Function GetLastError(ByVal connection As Connection) As Exception
    Sub ClearLastError(ByVal connection As Connection)
    Function IsStarted(ByVal connection As Connection) As Boolean
    Sub Terminate()
End Interface
