' Declares a chart legend with a position and Delete, the collection of its entries, and an entry
' that can be deleted. LegendEntries is overloaded: with no argument it returns the whole
' collection, and with an index it returns one entry.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface ILegend
    Inherits IExcelObject

    Sub Delete()

    Property Position() As xlLegendPosition

    Function LegendEntries() As ILegendEntries

    Function LegendEntries(ByVal index As Integer) As ILegendEntry
End Interface

Public Interface ILegendEntries
    Inherits IExcelObject, IEnumerable(Of ILegendEntry)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As ILegendEntry
End Interface

Public Interface ILegendEntry
    Inherits IExcelObject

    Sub Delete()
End Interface
