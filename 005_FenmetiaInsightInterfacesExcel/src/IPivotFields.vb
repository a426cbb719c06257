' Declares a pivot field and the fields collection, which looks fields up by index or by name. A
' field carries its placement (orientation, position and layout form), its summary (function,
' calculation, number format and subtotals), and its formula when it is calculated. It also
' exposes its data and label ranges, and AutoSort orders it by another field's name.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

#Region "Pivot Table"

Public Interface IPivotField
    Inherits IExcelObject

    Sub AutoSort(ByVal order As xlSortOrder, ByVal [field] As String, Optional ByVal pivotLine As Object = Nothing, Optional ByVal customSubtotal As Object = Nothing)

    Property Calculation() As xlPivotFieldCalculation

    ReadOnly Property Caption() As String

    Overloads ReadOnly Property IsCalculated() As Boolean

    ReadOnly Property DataRange() As IRange

    ReadOnly Property DataType() As xlPivotFieldDataType

    Sub Delete()

    Property [Function]() As XlConsolidationFunction

    Property Formula() As String

    ReadOnly Property LabelRange() As IRange

    Property LayoutForm() As XLLayoutForm

    Property Name() As String

    Property NumberFormat() As String

    Property Orientation() As XlPivotFieldOrientation

    Property Position() As Integer

    ReadOnly Property SourceName() As String

    ''' <summary>
    ''' Subtotals is the default property with an integer index, so field(i) means
    ''' field.Subtotals(i).
    ''' </summary>
    Default Overloads Property Subtotals(ByVal index As Integer) As Boolean

    Overloads Property SubtotalName() As String

    Overloads Property ShowDetail() As Boolean


End Interface


Public Interface IPivotFields
    Inherits IExcelObject, IEnumerable(Of IPivotField)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IPivotField
    Default ReadOnly Property Item(ByVal name As String) As IPivotField

End Interface

#End Region
