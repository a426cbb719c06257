' Wraps a workbook's custom views. CustomViews finds views by zero-based position or by name and
' can add new ones, while CustomView exposes one view's name and lets it be shown or deleted.
' Every call is forwarded to the wrapped COM object, and each view returned goes through
' GetChildObject.
Imports System.Collections
Imports System.Collections.Generic
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel

Public Class CustomViews
    Inherits ExcelObject
    Implements ICustomViews
    Implements IIndexEnumerable(Of ICustomView)

    Public Sub New(COMCustomerViews As Object, parent As ExcelObject)
        MyBase.New(COMCustomerViews, parent)
    End Sub

    Public Function Add(ViewName As String, Optional PrintSettings As Boolean = True, Optional RowColSettings As Boolean = True) As ICustomView Implements ICustomViews.Add
        ' Both flags default to True and are passed on as given; the COM view that Add returns is
        ' wrapped before it is handed back.
        Return Me.GetChildObject(Of CustomView)(Me.COMObject.Add(ViewName, PrintSettings, RowColSettings))
    End Function

    ReadOnly Property Count As Integer Implements ICustomViews.Count, IIndexEnumerable(Of ICustomView).Count
        Get
            Return Me.COMObject.Count
        End Get
    End Property

    Default ReadOnly Property Item(index As Integer) As ICustomView Implements ICustomViews.Item, IIndexEnumerable(Of ICustomView).Item
        Get
            ' Item(0) maps to COM item 1 because the COM collection is one-based.
            Return Me.GetChildObject(Of CustomView)(Me.COMObject(index + 1))
        End Get
    End Property

    Default ReadOnly Property Item(name As String) As ICustomView Implements ICustomViews.Item
        Get
            ' Looks up by name with no index shift.
            Return Me.GetChildObject(Of CustomView)(Me.COMObject(name))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ICustomView) Implements IEnumerable(Of ICustomView).GetEnumerator
        ' Iterates through the IIndexEnumerable Count and Item, so it yields views in the same
        ' order as indexing.
        Return New Interfaces.Excel.IndexEnumerator(Of ICustomView)(Me)
    End Function
End Class

Public Class CustomView
    Inherits ExcelObject
    Implements ICustomView

    Public Sub New(COMCustomView As Object, parent As ExcelObject)
        MyBase.New(COMCustomView, parent)
    End Sub

    Public Sub Delete() Implements ICustomView.Delete
        Me.COMObject.Delete
    End Sub

    ReadOnly Property Name As String Implements ICustomView.Name
        Get
            Return Me.COMObject.Name
        End Get
    End Property

    Public Sub Show() Implements ICustomView.Show
        Me.COMObject.Show
    End Sub
End Class
