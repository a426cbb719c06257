' Wraps a border line's color index, line style and weight.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IBorder
    Inherits IExcelObject


    Property ColorIndex() As Integer


    Property LineStyle() As xlLineStyle


    Property Weight() As xlBorderWeight


End Interface
