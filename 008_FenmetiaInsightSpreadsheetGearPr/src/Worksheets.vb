' Adapts the SpreadsheetGear worksheet collection to IWorksheets. The Friend constructor keeps the
' library collection. Count and Item by name or by index forward to it, and each Item wraps its
' result in a new Worksheet. Clone builds another wrapper over the same collection. Enumeration
' uses the nested WorksheetEnumerator, which walks integer indexes from 0 to Count - 1. Copy,
' Select, Add, PrintOut and the multi-name Item throw NotImplementedException.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Worksheets
   Inherits ExcelObject
   Implements IWorksheets

#Region "IExcelObject Members"
   Public Overrides Function Clone() As Object
      Return IWorksheets_Clone()
   End Function
#End Region

#Region "IWorksheets Members"
   Private Function IWorksheets_Clone() As IWorksheets Implements IWorksheets.Clone
      ' The clone shares the library collection, so no sheets are copied.
      Return New Worksheets(_worksheets)
   End Function
#End Region

   Public Sub Copy(Optional ByVal before As IWorksheet = Nothing, Optional ByVal after As IWorksheet = Nothing) Implements IWorksheets.Copy
      Throw New NotImplementedException()
   End Sub

   Public Sub [Select](Optional ByVal Replace As Boolean = True) Implements IWorksheets.Select
      Throw New NotImplementedException
   End Sub

   Friend Sub New(ByVal worksheets As SpreadsheetGear.IWorksheets)
      _worksheets = worksheets
   End Sub

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Return New Application(_worksheets.WorkbookSet)
      End Get
   End Property

   Public Function Add(Optional ByVal before As IWorksheet = Nothing, Optional ByVal after As IWorksheet = Nothing, Optional ByVal count As Integer = -1) As IWorksheet Implements IWorksheets.Add
      Throw New NotImplementedException()
   End Function

   Public ReadOnly Property Item(ByVal name As String) As IWorksheet Implements IWorksheets.Item
      Get
         Return New Worksheet(_worksheets(name))
      End Get
   End Property

   Public ReadOnly Property Item(ByVal names As String()) As IWorksheets Implements IWorksheets.Item
      Get
         Throw New NotImplementedException
      End Get
   End Property

   Public Sub PrintOut(Optional ByVal from As Object = Nothing, Optional ByVal [to] As Object = Nothing, Optional ByVal copies As Object = Nothing, Optional ByVal preview As Object = Nothing, Optional ByVal printToFile As Object = Nothing, Optional ByVal collate As Object = Nothing, Optional ByVal prToFileName As Object = Nothing, Optional ByVal ignorePrintAreas As Object = Nothing) Implements IWorksheets.PrintOut
      Throw New NotImplementedException
   End Sub

   Public ReadOnly Property Item(ByVal index As Integer) As IWorksheet Implements IWorksheets.Item
      Get
         ' The index is handed unchanged to the library indexer, with no offset. The enumerator
         ' below starts at 0 on that same indexer.
         Return New Worksheet(_worksheets(index))
      End Get
   End Property

   Public ReadOnly Property Count As Integer Implements IWorksheets.Count
      Get
         Return _worksheets.Count
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetWorksheetEnumerator()
   End Function

   Private Function GetWorksheetEnumerator() As IEnumerator(Of IWorksheet) Implements IEnumerable(Of IWorksheet).GetEnumerator
      ' Unlike Workbooks, which uses IndexEnumerator, this collection gets its own enumerator over
      ' the library collection.
      Return New WorksheetEnumerator(_worksheets)
   End Function

   ''' <summary>
   ''' Holds only the collection and a cursor. Count is read again on every MoveNext, so sheets
   ''' added or removed during a loop change where it stops.
   ''' </summary>
   Private Class WorksheetEnumerator
      Implements IEnumerator(Of IWorksheet)

      ' --- ctor
      Friend Sub New(ByVal worksheets As SpreadsheetGear.IWorksheets)
         _worksheets = worksheets
      End Sub

      Public ReadOnly Property Current() As IWorksheet Implements IEnumerator(Of IWorksheet).Current
         Get
            ' Each read builds a new Worksheet, so reading Current twice in one step gives two
            ' distinct wrappers. Reading it before the first MoveNext passes -1 to the library
            ' indexer.
            Return New Worksheet(_worksheets(_index))
         End Get
      End Property

      Private ReadOnly Property CurrentIEnumerator() As Object Implements IEnumerator.Current
         Get
            Return Current
         End Get
      End Property

      Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
         ' With 3 sheets, successive calls raise the index to 0, 1 and 2 and return True, then
         ' raise it to 3 and return False.
         _index += 1
         Return (_index < _worksheets.Count)
      End Function

      Public Sub Reset() Implements IEnumerator.Reset
         ' Puts the cursor back to -1, so the next MoveNext lands on index 0.
         _index = -1
      End Sub

#Region "IDisposable Members"
      Protected Overridable Sub Dispose(ByVal disposing As Boolean)
         ' There are no resources to release, so Dispose only records that it ran. A second call
         ' just sets the flag again.
         If disposedValue = False Then
         End If
         Me.disposedValue = True
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
         Dispose(True)
         GC.SuppressFinalize(Me)
      End Sub
#End Region

      ' ------------------------------------------------------------------------------------------------------
      Private _worksheets As SpreadsheetGear.IWorksheets
      Private _index As Integer = -1

      Private disposedValue As Boolean ' To detect redundant calls
   End Class

   ' --------------------------------------------------------------------------------------------------
   Private _worksheets As SpreadsheetGear.IWorksheets
End Class
