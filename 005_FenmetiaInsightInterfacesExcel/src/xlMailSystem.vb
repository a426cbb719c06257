''' <summary>
''' The mail system installed.
''' </summary>
Public Enum xlMailSystem
    xlNoMailSystem = 0
    xlMAPI = 1
    xlPowerTalk = 2
End Enum
