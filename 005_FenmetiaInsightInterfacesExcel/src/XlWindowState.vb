''' <summary>
''' The state of a window.
''' </summary>
Public Enum XlWindowState
    xlMaximized = -4137
    xlMinimized = -4140
    xlNormal = -4143
End Enum
