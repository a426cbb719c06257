' Wraps a cell interior: its color, color index and fill pattern.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IInterior
    Inherits IExcelObject


    Property Color() As Integer


    Property ColorIndex() As Integer


    Property Pattern() As xlPattern


End Interface
