''' <summary>
''' Which error bar parts are shown.
''' </summary>
Public Enum XlErrorBarInclude
    xlErrorBarIncludeNone = -4142
    xlErrorBarIncludeBoth = 1
    xlErrorBarIncludePlusValues = 2
    xlErrorBarIncludeMinusValues = 3
End Enum
