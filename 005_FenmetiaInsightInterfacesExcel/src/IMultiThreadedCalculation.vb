' Wraps multithreaded calculation: its enable switch, thread count and thread mode.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IMultiThreadedCalculation
    Inherits IExcelObject


    Property Enabled() As Boolean


    Property ThreadCount() As Integer


    Property ThreadMode() As xlThreadMode

End Interface
