' Declares conditional formats. Each condition reports its type, its operator, both formulas as
' strings, the range it applies to, and the font, interior and borders it uses. Borders is the
' condition's default property, keyed by xlBordersIndex. The collection is counted, is indexed by
' number, and has a collection-level Delete.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IFormatCondition
    Inherits IExcelObject

    ReadOnly Property [Operator]() As xlOperator
    ReadOnly Property Font() As IFont

    Default ReadOnly Property Borders(ByVal index As xlBordersIndex) As IBorder

    ReadOnly Property Interior() As IInterior
    ReadOnly Property Type() As xlFormatConditionType

    ReadOnly Property Formula1() As String
    ReadOnly Property Formula2() As String
    ReadOnly Property AppliesTo() As IRange
End Interface

Public Interface IFormatConditions
    Inherits IEnumerable(Of IFormatCondition), IExcelObject

    Default ReadOnly Property Item(ByVal index As Integer) As IFormatCondition
    ReadOnly Property Count() As Integer

    Sub Delete()
End Interface
