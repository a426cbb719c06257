''' <summary>
''' How AutoFilter joins two criteria. NotSet, 0, leaves the operator out.
''' </summary>
Public Enum XlAutoFilterOperator
    NotSet = 0
    xlAnd = 1
    xlOr = 2
End Enum
