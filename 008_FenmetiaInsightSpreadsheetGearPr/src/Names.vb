' Wraps the SpreadsheetGear defined-name collection of either a workbook or a worksheet behind
' INames. The constructor takes the parent as Object, tests its runtime type and caches that
' parent's Names collection. Parent and Application repeat the same type test later, either to
' rebuild a Workbook or Worksheet wrapper or to build an Application from the parent's
' WorkbookSet. Each Item call wraps the library name it finds in a new Name together with the
' parent. Enumeration hands this object, through IIndexEnumerable, to IndexEnumerator.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Names
   Inherits ExcelObject
   Implements INames, IIndexEnumerable(Of IName)

#Region "IExcelObject Members"
   Public Overrides Function Clone() As Object
      ' Clone builds a new wrapper that reads the same parent's Names again, so the names
      ' themselves are not copied.
      Return INames_Clone()
   End Function

   Private Function INames_Clone() As INames Implements INames.Clone
      Return New Names(_parent)
   End Function
#End Region

   Public ReadOnly Property Parent As Object Implements INames.Parent
      Get
         ' Parent builds a fresh wrapper on every call, so two reads are not reference-equal.
         If ParentIsWorkbook() Then
            Return New Workbook(CType(_parent, SpreadsheetGear.IWorkbook))
         Else
            Return New Worksheet(CType(_parent, SpreadsheetGear.IWorksheet))
         End If
      End Get
   End Property

   Friend Sub New(ByVal parent As Object)
      ' Nothing is rejected first because both type tests below are False for Nothing. Without
      ' this check it would reach the ArgumentException branch with a less precise message.
      If parent Is Nothing Then
         Throw New ArgumentNullException("parent")
      End If
      _parent = parent
      If ParentIsWorkbook() Then
         _names = CType(_parent, SpreadsheetGear.IWorkbook).Names
      ElseIf ParentIsWorksheet() Then
         _names = CType(_parent, SpreadsheetGear.IWorksheet).Names
      Else
         Throw New ArgumentException("Parent must be a worksheet or a workbook", "parent")
      End If
   End Sub

   Public Overrides ReadOnly Property Application As IApplication
      Get
         ' The Else branch is not reachable for an object built by the constructor, which already
         ' rejects every other parent type.
         If ParentIsWorkbook() Then
            Return New Application(CType(_parent, SpreadsheetGear.IWorkbook).WorkbookSet)
         ElseIf ParentIsWorksheet() Then
            Return New Application(CType(_parent, SpreadsheetGear.IWorksheet).WorkbookSet)
         Else
            Throw New NotImplementedException
         End If
      End Get
   End Property

   Public ReadOnly Property Count As Integer Implements INames.Count, IIndexEnumerable(Of IName).Count
      Get
         Return _names.Count
      End Get
   End Property

   Public ReadOnly Property Item(ByVal index As Integer) As IName Implements INames.Item, IIndexEnumerable(Of IName).Item
      Get
         ' The index is passed straight to the library collection, so its base and its range
         ' checks are the library's.
         Return New Name(_names(index), _parent)
      End Get
   End Property

   Public ReadOnly Property Item(ByVal name As String) As IName Implements INames.Item
      Get
         ' Matches the whole name, or the part after a sheet qualifier ending in "!", so "Total"
         ' does not find "GrandTotal". The comparison is case-sensitive.
         Dim gearName As SpreadsheetGear.IName = _names.Cast(Of SpreadsheetGear.IName)().Where(Function(n) n.Name = name OrElse n.Name.EndsWith("!" & name)).FirstOrDefault
         ' A missing name yields Nothing instead of an exception. When several names match, for
         ' example "Total" and "Sheet1!Total", the first one in collection order wins.
         If gearName IsNot Nothing Then
            Return New Name(gearName, _parent)
         Else
            Return Nothing
         End If
      End Get
   End Property

   Public Function Add( _
         ByVal name As String, _
         Optional ByVal refersTo As Object = Nothing, _
         Optional ByVal visible As Boolean = True, _
         Optional ByVal macroType As Object = Nothing, _
         Optional ByVal shortcutKey As Object = Nothing, _
         Optional ByVal category As Object = Nothing, _
         Optional ByVal nameLocal As Object = Nothing, _
         Optional ByVal refersToLocal As Object = Nothing, _
         Optional ByVal categoryLocal As Object = Nothing, _
         Optional ByVal refersToR1C1 As Object = Nothing, _
         Optional ByVal refersToR1C1Local As Object = Nothing) _
      As IName Implements INames.Add
      Throw New NotImplementedException
   End Function

   Public Function GetEnumerator() As IEnumerator(Of IName) Implements IIndexEnumerable(Of IName).GetEnumerator
      ' Enumeration is delegated to IndexEnumerator, which receives this collection through its
      ' IIndexEnumerable interface.
      Return New IndexEnumerator(Of IName)(Me)
   End Function

   Public Sub RemoveAt(ByVal index As Integer) Implements INames.RemoveAt
      ' Deletes the name in the underlying workbook or sheet through the library, not only from
      ' this wrapper.
      _names(index).Delete()
   End Sub

   Private Function GetIEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
   End Function

   Private Sub Dispose(ByVal keepItems As Boolean) Implements IExcelEnumerable(Of IName).Dispose
      Throw New NotImplementedException
   End Sub

   ''' <summary>
   ''' The constructor guarantees that exactly one of these two type tests is True for the stored
   ''' parent.
   ''' </summary>
   Private Function ParentIsWorkbook() As Boolean
      Return TypeOf _parent Is SpreadsheetGear.IWorkbook
   End Function

   Private Function ParentIsWorksheet() As Boolean
      Return TypeOf _parent Is SpreadsheetGear.IWorksheet
   End Function

   ' --------------------------------------------------------------------------------------------------
   Private _parent As Object
   ''' <summary>
   ''' Cached at construction, so Count, Item and RemoveAt all act on the collection of the parent
   ''' chosen then.
   ''' </summary>
   Private _names As SpreadsheetGear.INames
End Class
