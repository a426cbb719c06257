''' <summary>
''' Command kinds are coded 1 through 5, so an unset variable's 0 matches none.
''' </summary>
Public Enum xlCmdType
    xlCmdCube = 1
    xlCmdDefault = 4
    xlCmdList = 5
    xlCmdSql = 2
    xlCmdTable = 3
End Enum
