' Collects distinct internal ids for two kinds of selection, years and budget categories, and
' turns each collected set into one multi-select search criterion that matches any of them.
' Callers add ids through AddSelectFieldInternalId, which routes by kind to a list that skips
' duplicates. CreateSearchMultiSelectField then wraps each stored id as a record reference of the
' matching record type. The lists persist across calls, so a field built later includes every id
' added before it.
Imports Fenmetia.Insight.NetSuite.WebServices

Friend NotInheritable Class SearchMultiSelectFieldBuilder
Friend Enum SelectFieldType
Year
Category
End Enum

Private ReadOnly Property BudgetCategoryIds As List(Of String)
Get
Return _BudgetCategoryIds
End Get
End Property

Private ReadOnly Property YearIds As List(Of String)
Get
Return _YearIds
End Get
End Property

''' <summary>
''' An enum value outside Year and Category, which a cast can produce, is rejected here rather than
''' stored.
''' </summary>
Public Sub AddSelectFieldInternalId(id As String, fieldType As SelectFieldType)
Select Case fieldType
Case SelectFieldType.Year
	AddYearInternalId(id)
Case SelectFieldType.Category
	AddBudgetCategoryInternalId(id)
Case Else
	Throw New ArgumentException("Invalid FieldType", "fieldType")
End Select
End Sub

Public Function CreateSearchMultiSelectField(fieldType As SelectFieldType) As SearchMultiSelectField
Dim searchMultiSelectField As SearchMultiSelectField

Select Case fieldType
Case SelectFieldType.Year
	' ToArray runs the iterator at this point, so the field holds a snapshot of the ids. With no
	' ids added, the array is empty.
	searchMultiSelectField = SuiteTalkFactory.NewSearchMultiSelectField(CreateYearAccountingPeriodRecordRefs().ToArray(), SearchMultiSelectFieldOperator.anyOf)
Case SelectFieldType.Category
	searchMultiSelectField = SuiteTalkFactory.NewSearchMultiSelectField(CreateBudgetCategoryRecordRefs().ToArray(), SearchMultiSelectFieldOperator.anyOf)
Case Else
	Throw New ArgumentException("Invalid FieldType", "fieldType")
End Select

Return searchMultiSelectField
End Function

Private Sub AddBudgetCategoryInternalId(id As String)
' Contains compares strings exactly and case-sensitively, so "12" added twice is kept once, but
' "a" and "A" are both kept.
If Not BudgetCategoryIds.Contains(id) Then
BudgetCategoryIds.Add(id)
End If
End Sub

Private Sub AddYearInternalId(id As String)
If Not YearIds.Contains(id) Then
YearIds.Add(id)
End If
End Sub

Private Iterator Function CreateYearAccountingPeriodRecordRefs() As IEnumerable(Of RecordRef)
For Each id As String In YearIds
Yield SuiteTalkFactory.NewRecordRef(id, Nothing, RecordType.accountingPeriod)
Next
End Function

Private Iterator Function CreateBudgetCategoryRecordRefs() As IEnumerable(Of RecordRef)
For Each id As String In BudgetCategoryIds
Yield SuiteTalkFactory.NewRecordRef(id, Nothing, RecordType.budgetCategory)
Next
End Function

Private _BudgetCategoryIds As New List(Of String)
Private _YearIds As New List(Of String)
End Class
