' Wraps a SpreadsheetGear worksheet collection behind IWorksheets, handing out a new Worksheet
' wrapper for each lookup by name or index and reporting Count from the wrapped collection. Add
' and PrintOut raise NotImplementedException. Typed enumeration runs through the nested
' WorksheetEnumerator, which reads the SpreadsheetGear collection directly, so the enumerator and
' the indexer see the same live data.
Imports Fenmetia.Insight.Interfaces.Excel
Imports sp = SpreadsheetGear

Partial Public Class Worksheets
    Inherits ExcelObject
    Implements IWorksheets


    Public Function Clone() As IWorksheets Implements IWorksheets.Clone
        Return DirectCast(MyBase.Clone(), Worksheets)
    End Function

    Friend Sub New(worksheets As sp.IWorksheets)
        _worksheets = worksheets
    End Sub


    Public Function Add(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing, Optional count As Integer = -1) As IWorksheet Implements IWorksheets.Add
        Throw New NotImplementedException()
    End Function

    Public ReadOnly Property Item(name As String) As IWorksheet Implements IWorksheets.Item
        Get
            Return New Worksheet(_worksheets.Item(name))
        End Get
    End Property

    Public Sub PrintOut(Optional from As Object = Nothing, Optional [to] As Object = Nothing, Optional copies As Object = Nothing, Optional preview As Object = Nothing, Optional printToFile As Object = Nothing, Optional collate As Object = Nothing, Optional prToFileName As Object = Nothing, Optional ignorePrintAreas As Object = Nothing) Implements IWorksheets.PrintOut
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Item(index As Integer) As IWorksheet Implements IIndexEnumerable(Of IWorksheet).Item
        Get
            Return New Worksheet(_worksheets.Item(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IWorksheets.Count, IIndexEnumerable(Of IWorksheet).Count
        Get
            Return _worksheets.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetWorksheetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator(Of IWorksheet) Implements IEnumerable(Of IWorksheet).GetEnumerator
        Return New WorksheetEnumerator(_worksheets)
    End Function

    ''' <summary>
    ''' A cursor over the SpreadsheetGear collection that starts before the first element; each read
    ''' of Current builds a new Worksheet wrapper around the sheet at the cursor.
    ''' </summary>
    Private Class WorksheetEnumerator
        Implements IEnumerator(Of IWorksheet)

        Dim _worksheets As sp.IWorksheets
        ''' <summary>
        ''' A value of -1 means the cursor sits before the first sheet; Reset returns it here.
        ''' </summary>
        Dim _index As Integer = -1
        Dim disposedValue As Boolean

        Friend Sub New(worksheets As sp.IWorksheets)
            _worksheets = worksheets
        End Sub

        Public ReadOnly Property Current As IWorksheet Implements IEnumerator(Of IWorksheet).Current
            Get
                Return New Worksheet(_worksheets.Item(_index))
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _index += 1
            ' Count is read on every step, so sheets added or removed mid-walk change where
            ' enumeration stops. With three sheets, successive calls set the index to 0, 1 and 2
            ' and return True, then set it to 3 and return False.
            Return _index < _worksheets.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub

        ''' <summary>
        ''' Only sets disposedValue; the enumerator holds no resource of its own, and MoveNext and
        ''' Current do not consult the flag.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If

            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
