' Wraps an AutoFilter: its range, its per-column Filters, FilterMode, and ShowAllData.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IAutoFilter
    Inherits IExcelObject

    Sub ShowAllData()

    ReadOnly Property FilterMode() As Boolean

    ReadOnly Property Range() As IRange

    ReadOnly Property Filters() As IFilters

End Interface
