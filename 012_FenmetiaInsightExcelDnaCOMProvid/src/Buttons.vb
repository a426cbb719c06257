' Presents an Excel Buttons collection as a zero-based, enumerable IButtons. Add and Item wrap the
' COM buttons they obtain as Button children of this collection, and both GetEnumerator overloads
' hand this object to an IndexEnumerator.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Buttons
    Inherits ExcelObject
    Implements IButtons, IIndexEnumerable(Of IButton)

    Sub New(COMButtons As Object, parent As ExcelObject)
        MyBase.New(COMButtons, parent)
    End Sub

    Public Function Add(left As Double, top As Double, width As Double, height As Double) As IButton Implements IButtons.Add
        Return GetChildObject(Of Button)(COMObject.Add(left, top, width, height))
    End Function

    Public ReadOnly Property Count As Integer Implements IButtons.Count, IIndexEnumerable(Of IButton).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IButton Implements IButtons.Item, IIndexEnumerable(Of IButton).Item
        Get
            ' Needs to be 1 based
            Dim result As IButton = Nothing
            ' Callers index from 0 while Excel's Item is 1-based, hence index + 1; with Count = 3,
            ' index 2 maps to Item(3) and index 3 returns Nothing.
            If index < Count AndAlso Count > 0 Then result = GetChildObject(Of Button)(COMObject.Item(index + 1))
            Return result
        End Get
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New IndexEnumerator(Of IButton)(Me)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IButton) Implements IEnumerable(Of IButton).GetEnumerator
        Return New IndexEnumerator(Of IButton)(Me)
    End Function

End Class
