' Declares a pivot table and the counted collection of pivot tables, indexed by number or by name.
' A table hands out its fields by role (column, row, data, hidden and visible), each as an
' IPivotFields collection, with the full set through PivotFields and the calculated ones through
' CalculatedFields. Its cache can be read or swapped with ChangePivotCache, and TableRange1 and
' TableRange2 give its placed ranges.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

#Region "Pivot and Filter Enumerables"

Public Interface IPivotTable
    Inherits IExcelObject

    ''' <summary>
    ''' Caption defaults to Nothing and the function to xlUnknown; function is bracketed because it
    ''' is a Visual Basic keyword.
    ''' </summary>
    Function AddDataField(ByVal [field] As IPivotField, Optional ByVal caption As String = Nothing, Optional ByVal [function] As XlConsolidationFunction = XlConsolidationFunction.xlUnknown) As Object

    Function CalculatedFields() As ICalculatedFields

    Sub ChangePivotCache(ByVal PivotCache As IPivotCache)

    ReadOnly Property ColumnFields() As IPivotFields

    ReadOnly Property DataFields() As IPivotFields

    Property EnableFieldList() As Boolean

    ReadOnly Property HiddenFields() As IPivotFields

    Property ManualUpdate() As Boolean

    Property Name() As String

    Overloads Function PivotCache() As IPivotCache

    Function PivotFields() As IPivotFields

    ReadOnly Property RowFields() As IPivotFields

    Property SaveData() As Boolean

    Property Tag() As String

    ReadOnly Property TableRange1() As IRange

    ReadOnly Property TableRange2() As IRange

    Sub RepeatAllLabels(ByVal repeat As XLPivotFieldRepeatLabels)

    Sub RowAxisLayout(ByVal rowLayout As XLRowLayoutType)

    Property ShowDrillIndicators() As Boolean

    Property ShowTableStyleRowHeaders() As Boolean

    ReadOnly Property Slicers() As ISlicers

    ReadOnly Property VisibleFields() As IPivotFields

    Property CacheIndex() As Integer

    Property HasAutoFormat() As Boolean

End Interface

Public Interface IPivotTables
    Inherits IExcelObject, IEnumerable(Of IPivotTable)

    ReadOnly Property Count() As Integer

    Default ReadOnly Property Item(ByVal index As Integer) As IPivotTable

    Default ReadOnly Property Item(ByVal name As String) As IPivotTable

End Interface

#End Region
