' A counted, indexed collection of a workbook's data connections, each returned as an
' IWorkbookConnection.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IConnections
    Inherits IExcelObject, IEnumerable(Of IWorkbookConnection)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IWorkbookConnection


End Interface
