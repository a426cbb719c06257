' Wraps one chart axis: its scale bounds, its major unit and time scale, its tick marks and
' labels, its gridlines and display-unit label, plus Delete and Select.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IAxis
    Inherits IExcelObject


    Property AxisBetweenCategories() As Boolean


    Property CategoryType() As xlCategoryType


    Sub Delete()


    Property HasDisplayUnitLabel() As Boolean


    Property HasMajorGridlines() As Boolean


    Property HasMinorGridlines() As Boolean


    ReadOnly Property MajorGridlines() As IGridlines


    Property MajorUnit() As Double


    Property MajorUnitScale() As xlTimeUnit


    Property MajorTickMark() As xlTickMark


    Property MaximumScale() As Double


    Property MinimumScale() As Double


    ''' <summary>
    ''' Select is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Sub [Select]()


    ReadOnly Property TickLabels() As ITickLabels


    Property TickLabelPosition() As xlTickLabelPosition


End Interface
