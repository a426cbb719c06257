' Presents a pivot table's calculated fields as a zero-based enumerable of IPivotField wrappers.
' Add creates the field in Excel and returns it wrapped as a PivotField child of this collection;
' both GetEnumerator overloads return an IndexEnumerator over this object.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class CalculatedFields
    Inherits ExcelObject
    Implements ICalculatedFields, IIndexEnumerable(Of IPivotField)

    Sub New(COMCalculatedFields As Object, parent As ExcelObject)
        MyBase.New(COMCalculatedFields, parent)
    End Sub

    Public Function Add(name As String, formula As String, Optional useStandardFormula As Boolean = False) As IPivotField Implements ICalculatedFields.Add
        Return GetChildObject(Of PivotField)(COMObject.Add(name, formula, useStandardFormula))
    End Function

    Public ReadOnly Property Item(index As Integer) As IPivotField Implements ICalculatedFields.Item, IIndexEnumerable(Of IPivotField).Item
        Get
            ' Shifts the zero-based index to Excel's 1-based default member, so index 0 reads the
            ' first field; no range check is made, so any index is passed on to Excel.
            Return GetChildObject(Of PivotField)(COMObject(index + 1))
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IIndexEnumerable(Of IPivotField).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New IndexEnumerator(Of IPivotField)(Me)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IPivotField) Implements IEnumerable(Of IPivotField).GetEnumerator
        Return New IndexEnumerator(Of IPivotField)(Me)
    End Function

End Class
