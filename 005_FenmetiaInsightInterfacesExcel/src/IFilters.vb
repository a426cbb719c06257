' Declares AutoFilter column filters: a counted, indexed collection, and for each filter its two
' criteria, its operator, whether it is on, and a Long count. On and Operator are bracketed
' because they are Visual Basic keywords.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IFilters
    Inherits IExcelObject, IEnumerable(Of IFilter)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IFilter

End Interface

Public Interface IFilter
    Inherits IExcelObject

    ReadOnly Property Count() As Long
    ReadOnly Property Criteria1() As Object
    ReadOnly Property Criteria2() As Object
    ReadOnly Property [On]() As Boolean
    ReadOnly Property [Operator]() As XlAutoFilterOperator
End Interface
