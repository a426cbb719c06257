''' <summary>
''' The data type of a pivot field.
''' </summary>
Public Enum xlPivotFieldDataType
    xlDate = 2
    xlNumber = -4145
    xlText = -4158
End Enum
