' Wraps COM add-ins, each with a Connect switch and its Object, looked up by index or by name.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface ICOMAddin
    Inherits IExcelObject


    Property Connect() As Boolean


    Property [Object]() As Object


End Interface


Public Interface ICOMAddins
    Inherits IExcelObject

    Function Item(ByVal index As Integer) As ICOMAddin

    Function Item(ByVal name As String) As ICOMAddin


End Interface
