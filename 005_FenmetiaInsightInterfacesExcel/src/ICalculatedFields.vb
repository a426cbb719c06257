''' <summary>
''' Calculated fields of a pivot table; Add builds one from a name and a formula and returns it as
''' an IPivotField.
''' </summary>
Public Interface ICalculatedFields
    Inherits IExcelObject, IEnumerable(Of IPivotField)

    Function Add(ByVal name As String, ByVal formula As String, Optional ByVal useStandardFormula As Boolean = False) As IPivotField

    Default ReadOnly Property Item(ByVal index As Integer) As IPivotField


End Interface
