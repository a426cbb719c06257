Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Collections.Generic

''' <summary>
''' Represents a collection of ListColumn objects in a list (a ListObject object).
''' </summary>
Public Class ListColumns
    Inherits ExcelObject
    Implements IIndexEnumerable(Of IListColumn), IListColumns

    ''' <summary>
    ''' Creates a new ListColumns object
    ''' </summary>
    Public Sub New(COMListColumns As Object, parent As ExcelObject)
        MyBase.New(COMListColumns, parent)
    End Sub

    ''' <summary>
    ''' Returns the number of objects in the specified collection.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IIndexEnumerable(Of IListColumn).Count, IListColumns.Count
        Get
            ' The count is read live from COM, so it changes after Add.
            Return COMObject.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns a single object from a collection.
    ''' </summary>
    Public ReadOnly Property Item(index As Object) As IListColumn Implements IListColumns.Item
        Get
            ' The index is passed on unchanged, so this overload follows COM numbering: a
            ' number is one-based, and a column name also works.
            Return GetChildObject(Of ListColumn)(COMObject.Item(index))
        End Get
    End Property
    ''' <summary>
    ''' Returns a single object from a collection.
    ''' </summary>
    Public ReadOnly Property Item(index As Integer) As IListColumn Implements IIndexEnumerable(Of IListColumn).Item
        Get
            ' The COM collection is one-based, so the zero-based index is shifted by one here.
            ' For example, Item(0) returns the first column and Item(Count - 1) returns the
            ' last.
            Return GetChildObject(Of ListColumn)(COMObject.Item(index + 1))
        End Get
    End Property

    ''' <summary>
    ''' Creates a new list column
    ''' </summary>
    ''' <param name="position">The column’s position in the list.</param>
    Public Function Add(Optional position As Object = Nothing) As IListColumn Implements IListColumns.Add
        ' The position is forwarded unchanged, so it follows one-based COM numbering and not
        ' the zero-based Item(Integer).
        Return GetChildObject(Of ListColumn)(COMObject.Add(If(position, System.Type.Missing)))
    End Function

    ''' <summary>
    ''' Returns an <see cref="IndexEnumerator(Of T)"/> to enumerate all the objects in a collection.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of IListColumn) Implements IEnumerable(Of IListColumn).GetEnumerator
        Return New IndexEnumerator(Of IListColumn)(Me)
    End Function

    ''' <summary>
    ''' Returns an <see cref="IndexEnumerator(Of T)"/> to enumerate all the objects in a collection.
    ''' </summary>
    Private Function System_Collections_IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' The non-generic enumerator delegates to the generic one, so both enumerate the same
        ' way.
        Return GetEnumerator()
    End Function
End Class
