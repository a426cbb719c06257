' Presents a COM Axes collection as a zero-based indexable list of Axis wrappers that also
' supports For Each.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Axes
    Inherits ExcelObject
    Implements IAxes, IIndexEnumerable(Of IAxis)

    Public Sub New(COMAxes As Object, parent As ExcelObject)
        MyBase.New(COMAxes, parent)
    End Sub

#Region "COM Object"

#Region "IAxes"

    Public ReadOnly Property Count As Integer Implements IAxes.Count, IIndexEnumerable(Of IAxis).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IAxis Implements IAxes.Item, IIndexEnumerable(Of IAxis).Item
        Get
            ' Shifts the zero-based index to the COM collection's one-based numbering, so index 0
            ' reads COM Item(1). Unlike Areas.Item, this Item is not the default property, so
            ' callers must name it explicitly.
            Return GetChildObject(Of Axis)(COMObject.Item(index + 1))
        End Get
    End Property

#End Region

#End Region

#Region "IEnumerable(Of IAxis)"

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of IAxis) Implements System.Collections.Generic.IEnumerable(Of IAxis).GetEnumerator
        ' For Each goes through an IndexEnumerator built on this object, not through the COM
        ' enumerator.
        Return New IndexEnumerator(Of IAxis)(Me)
    End Function

#End Region

End Class
