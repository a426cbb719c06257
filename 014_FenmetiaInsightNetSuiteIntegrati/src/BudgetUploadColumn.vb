''' <summary>
''' Seven budget upload column kinds; Class is bracketed because it is a keyword.
''' </summary>
Friend Enum BudgetUploadColumn
    Account
    Category
    [Class]
    Department
    Location
    Period
    Subsidiary
End Enum
