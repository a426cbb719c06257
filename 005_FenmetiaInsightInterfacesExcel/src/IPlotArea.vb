' Wraps a chart plot area: its border, interior and top position.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IPlotArea
    Inherits IExcelObject


    ReadOnly Property Border() As IBorder


    ReadOnly Property Interior() As IInterior


    Property Top() As Double


End Interface
