''' <summary>
''' Uses two explicit codes, 1 and 2; an unset variable holds 0, which matches neither.
''' </summary>
Public Enum [Operator]
    xlBetween = 1
    xlNotBetween = 2
End Enum
