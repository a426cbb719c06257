' A counted collection of chart axes, indexed by number, each exposed as an IAxis wrapper.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IAxes
    Inherits IExcelObject, IEnumerable(Of IAxis)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IAxis

End Interface
