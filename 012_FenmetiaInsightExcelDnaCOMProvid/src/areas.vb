' Presents a COM Areas collection as a zero-based indexable list of Range wrappers that can also
' be walked with For Each.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Areas
    Inherits ExcelObject
    Implements IAreas, IIndexEnumerable(Of IRange)

    Public Sub New(COMAreas As Object, parent As ExcelObject)
        MyBase.New(COMAreas, parent)
    End Sub

#Region "COM Object"

#Region "IAreas"

    Public ReadOnly Property Count As Integer Implements IAreas.Count, IIndexEnumerable(Of IRange).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Default ReadOnly Property Item(index As Integer) As IRange Implements IIndexEnumerable(Of IRange).Item, IAreas.Item
        Get
            ' Callers index from zero while the COM collection starts at one, so index 0 reads COM
            ' Item(1) and index Count-1 reads the last area.
            Return GetChildObject(Of Range)(COMObject.Item(index + 1))
        End Get
    End Property

#End Region

#End Region

#Region "IEnumerable(Of IRange)"

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of IRange) Implements System.Collections.Generic.IEnumerable(Of IRange).GetEnumerator
        ' Enumeration goes through an IndexEnumerator given this object, not through the COM
        ' collection's own enumerator.
        Return New IndexEnumerator(Of IRange)(Me)
    End Function

#End Region

End Class
