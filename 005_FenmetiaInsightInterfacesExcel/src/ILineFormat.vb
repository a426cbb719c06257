' Wraps a line format: its fore color, and its transparency and weight as Doubles.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface ILineFormat
    Inherits IExcelObject


    Property ForeColor() As IColorFormat


    Property Transparency() As Double


    Property Weight() As Double


End Interface
