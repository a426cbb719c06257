' Wraps a chart element's format, exposing its fill and its line.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IChartFormat
    Inherits IExcelObject


    ReadOnly Property Fill() As IFillFormat


    ReadOnly Property Line() As ILineFormat

End Interface
