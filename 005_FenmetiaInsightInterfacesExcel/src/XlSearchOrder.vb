''' <summary>
''' Has search order codes 1 and 2; an unset variable holds 0, which matches neither member.
''' </summary>
Public Enum XlSearchOrder
    xlByRows = 1
    xlByColumns = 2
End Enum
