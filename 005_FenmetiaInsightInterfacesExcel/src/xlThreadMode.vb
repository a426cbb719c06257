''' <summary>
''' Whether multi-threaded calculation picks its thread count itself.
''' </summary>
Public Enum xlThreadMode
    xlThreadModeAutomatic = 0
    xlThreadModeManual = 1
End Enum
