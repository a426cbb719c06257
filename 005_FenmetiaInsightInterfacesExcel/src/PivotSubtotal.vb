''' <summary>
''' Subtotal codes run 1 through 12 in declaration order, so an unset variable's 0 names no member.
''' </summary>
Public Enum PivotSubtotal
    Automatic = 1
    Sum = 2
    Count = 3
    Average = 4
    Max = 5
    Min = 6
    Product = 7
    CountNums = 8
    StdDev = 9
    StdDevp = 10
    Var = 11
    Varp = 12
End Enum
