''' <summary>
''' Text orientation.
''' </summary>
Public Enum xlOrientation
    xlDownward = -4170
    xlHorizontal = -4128
    xlUpward = -4171
    xlVertical = -4166
End Enum
