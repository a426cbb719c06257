''' <summary>
''' How an error bar's extent is worked out.
''' </summary>
Public Enum XlErrorBarType
    xlErrorBarTypeCustom = -4114
    xlErrorBarTypeStDev = -4155
    xlErrorBarTypeFixedValue = 1
    xlErrorBarTypePercent = 2
    xlErrorBarTypeStError = 4
End Enum
