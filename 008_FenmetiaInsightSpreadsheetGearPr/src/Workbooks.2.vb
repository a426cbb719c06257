' Wraps a SpreadsheetGear workbook collection behind IWorkbooks and builds a fresh Workbook
' wrapper around the underlying item on each Add, Item or Open call, so two reads of the same
' workbook give distinct wrapper objects. Count comes straight from the wrapped collection, and
' the typed enumerator walks indices through Count and Item.
Imports Fenmetia.Insight.Interfaces.Excel
Imports sp = SpreadsheetGear


Partial Public Class Workbooks
    Inherits ExcelObject
    Implements IWorkbooks, IIndexEnumerable(Of IWorkbook)

    Public Function Clone() As IWorkbooks Implements IWorkbooks.Clone
        ' DirectCast throws InvalidCastException if the base Clone returns anything other than a
        ' Workbooks.
        Return DirectCast(MyBase.Clone(), Workbooks)
    End Function

    ''' <summary>
    ''' Being Friend, only code in this assembly can wrap a SpreadsheetGear collection; the argument
    ''' is stored without a null check.
    ''' </summary>
    Friend Sub New(workbooks As sp.IWorkbooks)
        _workbooks = workbooks
    End Sub

    Public Function Add() As IWorkbook
        Return New Workbook(_workbooks.Add())
    End Function

    Public ReadOnly Property Count As Integer Implements IWorkbooks.Count, IIndexEnumerable(Of IWorkbook).Count
        Get
            Return _workbooks.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IWorkbook Implements IIndexEnumerable(Of IWorkbook).Item
        Get
            Return New Workbook(_workbooks.Item(index))
        End Get
    End Property

    Public ReadOnly Property Item(name As String) As IWorkbook
        Get
            Return New Workbook(_workbooks.Item(name))
        End Get
    End Property

    Public Function Open(fileName As String,
     Optional updateLinks As Object = Nothing,
     Optional [readOnly] As Boolean = False,
     Optional format As Object = Nothing,
     Optional password As String = Nothing,
     Optional writeResPassword As String = Nothing,
     Optional ignoreReadOnlyRecommened As Boolean = False,
     Optional origin As Object = Nothing,
     Optional delimeter As String = Nothing,
     Optional editable As Boolean = False,
     Optional notify As Boolean = False,
     Optional converter As Object = Nothing,
     Optional addToMru As Boolean = False,
     Optional local As Boolean = False,
     Optional corruptLoad As Object = Nothing) As IWorkbook Implements IWorkbooks.Open

        ' Only fileName and password reach SpreadsheetGear; every other argument, including
        ' readOnly, is accepted and ignored.
        Return New Workbook(_workbooks.Open(fileName, password))

    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetWorkbookEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator(Of IWorkbook) Implements IEnumerable(Of IWorkbook).GetEnumerator
        ' Passing Me makes the enumerator read this wrapper's Count and Item(index), so each
        ' yielded workbook is a new Workbook.
        Return New IndexEnumerator(Of IWorkbook)(Me)
    End Function

End Class
