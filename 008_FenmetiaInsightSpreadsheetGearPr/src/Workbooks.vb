' Adapts the SpreadsheetGear workbook collection to IWorkbooks. The Friend constructor stores the
' library collection, and each accessor wraps what the library returns in a new Workbook. Repeated
' Item calls therefore give distinct wrapper objects over the same workbook. Application is
' rebuilt on each read from the collection's WorkbookSet. Enumeration hands this object, through
' IIndexEnumerable, to IndexEnumerator.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Workbooks
   Inherits ExcelObject
   Implements IWorkbooks
   Implements IIndexEnumerable(Of IWorkbook)

#Region "IExcelObject Members"
   Public Overrides Function Clone() As Object
      Return IWorkbooks_Clone()
   End Function
#End Region

#Region "IWorkbooks Members"
   Private Function IWorkbooks_Clone() As IWorkbooks Implements IWorkbooks.Clone
      ' The clone shares the same library collection reference, so a workbook added through either
      ' object shows up in both Counts.
      Return New Workbooks(_workbooks)
   End Function
#End Region

   Friend Sub New(ByVal workbooks As SpreadsheetGear.IWorkbooks)
      _workbooks = workbooks
   End Sub

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Return New Application(_workbooks.WorkbookSet)
      End Get
   End Property

   Public Function Add() As IWorkbook Implements IWorkbooks.Add
      ' The library creates and registers the new workbook first. The wrapper is then built around
      ' whatever it returns.
      Return New Workbook(_workbooks.Add())
   End Function

   Public ReadOnly Property Count() As Integer Implements IWorkbooks.Count, IIndexEnumerable(Of IWorkbook).Count
      Get
         Return _workbooks.Count
      End Get
   End Property

   Public ReadOnly Property Item(ByVal index As Integer) As IWorkbook Implements IWorkbooks.Item, IIndexEnumerable(Of IWorkbook).Item
      Get
         Return New Workbook(_workbooks(index))
      End Get
   End Property

   Public ReadOnly Property Item(ByVal name As String) As IWorkbook Implements IWorkbooks.Item
      Get
         ' Name lookup and its matching rules belong to the library indexer.
         Return New Workbook(_workbooks(name))
      End Get
   End Property

   Public Function Open( _
        ByVal fileName As String, _
        Optional ByVal updateLinks As Object = Nothing, _
        Optional ByVal [readOnly] As Boolean = False, _
        Optional ByVal format As Object = Nothing, _
        Optional ByVal password As String = Nothing, _
        Optional ByVal writeResPassword As String = Nothing, _
        Optional ByVal ignoreReadOnlyRecommened As Boolean = False, _
        Optional ByVal origin As Object = Nothing, _
        Optional ByVal delimeter As String = Nothing, _
        Optional ByVal editable As Boolean = False, _
        Optional ByVal notify As Boolean = False, _
        Optional ByVal converter As Object = Nothing, _
        Optional ByVal addToMru As Boolean = False, _
        Optional ByVal local As Boolean = False, _
        Optional ByVal corruptLoad As Object = Nothing) _
     As IWorkbook Implements IWorkbooks.Open
      ' Only fileName and password are passed to the library's Open. The other parameters, such as
      ' readOnly or delimeter, do not affect the result.
      Return New Workbook(_workbooks.Open(fileName, password))
   End Function

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      ' The public non-generic GetEnumerator forwards to the typed one, so both paths produce the
      ' same kind of IndexEnumerator.
      Return GetWorkbookEnumerator()
   End Function

   Private Function GetWorkbookEnumerator() As IEnumerator(Of IWorkbook) Implements IEnumerable(Of IWorkbook).GetEnumerator
      Return New IndexEnumerator(Of IWorkbook)(Me)
   End Function

   ' ---------------------------------------------------------------------------------------------------
   Private _workbooks As SpreadsheetGear.IWorkbooks
End Class
