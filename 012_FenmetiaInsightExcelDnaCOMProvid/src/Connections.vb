' Presents a workbook's connections as a read-only, zero-based collection of IWorkbookConnection
' wrappers, each built from the COM item through GetChildObject. Enumeration runs through
' IndexEnumerator using the same Count and Item.
Imports System.Collections
Imports System.Collections.Generic
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Connections
    Inherits ExcelObject
    Implements IConnections
    Implements IIndexEnumerable(Of IWorkbookConnection)

    Public Sub New(COMConnections As Object, parent As ExcelObject)
        MyBase.New(COMConnections, parent)
    End Sub

    ReadOnly Property Count As Integer Implements IConnections.Count, IIndexEnumerable(Of IWorkbookConnection).Count
        Get
            Return Me.COMObject.Count
        End Get
    End Property

    Default ReadOnly Property Item(index As Integer) As IWorkbookConnection Implements IConnections.Item, IIndexEnumerable(Of IWorkbookConnection).Item
        Get
            ' Adds one because COM positions start at 1, so index 2 requests the third connection.
            Return Me.GetChildObject(Of WorkbookConnection)(Me.COMObject(index + 1))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Delegates to the generic enumerator so both forms of iteration agree.
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IWorkbookConnection) Implements IEnumerable(Of IWorkbookConnection).GetEnumerator
        Return New Interfaces.Excel.IndexEnumerator(Of IWorkbookConnection)(Me)
    End Function
End Class
