Imports System.Collections.Generic
Imports System.Collections
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Collection of slicers.
''' </summary>
Public Class Slicers
    Inherits ExcelObject
    Implements ISlicers,
         IIndexEnumerable(Of ISlicer)

    ''' <summary>
    ''' Creates a slicers collection.
    ''' </summary>
    ''' <param name="COMObject">COM object.</param>
    Public Sub New(COMObject As Object)
        MyBase.New(COMObject)
    End Sub

    ''' <summary>
    ''' Creates a slicer collection object.
    ''' </summary>
    ''' <param name="COMObject">COM object.</param>
    ''' <param name="parent">Parent object.</param>
    Public Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    ''' <inheritdoc/>
    Public ReadOnly Property Count As Integer Implements IIndexEnumerable(Of ISlicer).Count
        Get
            ' The count is read from the COM collection on every call, so slicers added or removed
            ' in the workbook change it at once.
            Return MyBase.COMObject.Count
        End Get
    End Property

    ''' <inheritdoc/>
    Default Public ReadOnly Property Item(index As Integer) As ISlicer Implements IIndexEnumerable(Of ISlicer).Item
        Get
            ' Callers index from 0 but the COM collection starts at 1. Index 0 fetches COM item 1,
            ' and the last valid index is Count - 1.
            Return MyBase.GetChildObject(Of Slicer)(MyBase.COMObject(index + 1))
        End Get
    End Property

    ''' <inheritdoc/>
    Private Sub Dispose(keepChildren As Boolean) Implements IExcelEnumerable(Of ISlicer).Dispose
        If keepChildren Then
            ' With keepChildren set, Slicer wrappers are dropped from this object's children
            ' before the base disposal runs.
            MyBase.RemoveChildrenOfType(GetType(Slicer))
        End If
        MyBase.Dispose()
    End Sub

    ''' <inheritdoc/>
    Public Function GetEnumerator() As IEnumerator(Of ISlicer) Implements IEnumerable(Of ISlicer).GetEnumerator
        Return New IndexEnumerator(Of ISlicer)(Me)
    End Function

    ''' <inheritdoc/>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        ' The non-generic enumerator hands back the generic one, so both walk the same indexes.
        Return Me.GetEnumerator()
    End Function

End Class

''' <summary>
''' Slicer class.
''' </summary>
Public Class Slicer
    Inherits ExcelObject
    Implements ISlicer

    ''' <summary>
    ''' Creates a slicer object.
    ''' </summary>
    ''' <param name="COMObject">COM object.</param>
    Public Sub New(COMObject As Object)
        MyBase.New(COMObject)
    End Sub

    ''' <summary>
    ''' Creates a slicer object.
    ''' </summary>
    ''' <param name="COMObject">COM object.</param>
    ''' <param name="parent">Parent object.</param>
    Public Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    ''' <inheritdoc/>
    Public Sub Delete() Implements ISlicer.Delete
        ' This deletes the slicer in the workbook. The wrapper object itself stays and is not
        ' removed from any collection here.
        MyBase.COMObject.Delete()
    End Sub

End Class
