' Wraps a late-bound Excel worksheet COM object, held as COMObject by the ExcelObject base, behind
' the IWorksheet interface. Most members forward straight to the COM object. Results that are
' Excel objects go through GetChildObject with the matching wrapper type, so callers only see
' interface types. Optional arguments pass through MissingHelper.Resolve before they reach COM.
' The largest row and column numbers are read from the sheet once, cached, and then used to
' bounds-check the Cells and Range indexers.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Worksheet
    Inherits ExcelObject
    Implements IWorksheet

    Private _callCount As Integer = 0
    ''' <summary>
    ''' -1 marks the value as not yet read from the sheet. MaxRowIndex replaces it on first use, and
    ''' it stays fixed for the life of this wrapper.
    ''' </summary>
    Private _maxRowIndex As Integer = -1
    ''' <summary>
    ''' Uses the same -1 "not yet read" marker as _maxRowIndex, and is filled by MaxColIndex.
    ''' </summary>
    Private _maxColIndex As Integer = -1

    Public Sub Activate() Implements IWorksheet.Activate
        COMObject.Activate()
    End Sub

    Public ReadOnly Property AutoFilter As IAutoFilter Implements IWorksheet.AutoFilter
        Get
            ' When the sheet has no filter, this returns Nothing rather than a wrapper around a
            ' Nothing COM object, so callers can test the result for Nothing.
            If COMObject.AutoFilter Is Nothing Then
                Return Nothing
            End If
            Return GetChildObject(Of AutoFilter)(COMObject.AutoFilter)
        End Get
    End Property

    Public Property AutoFilterMode As Boolean Implements IWorksheet.AutoFilterMode
        Get
            Return COMObject.AutoFilterMode
        End Get
        Set(value As Boolean)
            ' You can now only turn off using Autofilter using the AutoFilterMode method
            If value = True Then Throw New ArgumentException("AutoFilter cannot be turned on by setting the AutoFilterMode property, instead use Range.AutoFilter to create an AutoFilter for a given range", "value")
            ' Only False can get here, because True throws above. So this setter can only turn
            ' filtering off.
            COMObject.AutoFilterMode = value
        End Set
    End Property

    Public ReadOnly Property Buttons As IButtons Implements IWorksheet.Buttons
        Get
            Return GetChildObject(Of Buttons)(COMObject.Buttons)
        End Get
    End Property

    Public Sub Calculate() Implements IWorksheet.Calculate
        COMObject.Calculate()
    End Sub

    Public ReadOnly Property Cells(Optional ByVal rowIndex As Integer = 0, Optional ByVal columnIndex As Integer = 0) As IRange Implements IWorksheet.Cells
        Get
            ' Zero passes these checks on purpose, because 0 means "not given" below. The first
            ' call also triggers the one-time reads behind MaxRowIndex and MaxColIndex.
            If rowIndex < 0 OrElse rowIndex > MaxRowIndex Then
                Throw New ArgumentOutOfRangeException("rowIndex")
            End If
            If columnIndex < 0 OrElse columnIndex > MaxColIndex Then
                Throw New ArgumentOutOfRangeException("columnIndex")
            End If

            ' For an Integer, comparing with Nothing is comparing with 0. So the branch is chosen
            ' by which indexes are non-zero: Cells(3, 5) gives one cell, Cells(3) passes only the
            ' row, Cells(0, 5) passes an empty first argument and the column, and Cells() returns
            ' the whole Cells range.
            If rowIndex <> Nothing And columnIndex <> Nothing Then
                Return GetChildObject(Of Range)(COMObject.Cells(rowIndex, columnIndex))
            ElseIf rowIndex <> Nothing Then
                Return GetChildObject(Of Range)(COMObject.Cells(rowIndex))
            ElseIf columnIndex <> Nothing Then
                Return GetChildObject(Of Range)(COMObject.Cells(, columnIndex))
            Else
                Return GetChildObject(Of Range)(COMObject.Cells)
            End If
        End Get
    End Property

    Public Function ChartObjects(Optional index As Object = Nothing) As IChartObjects Implements IWorksheet.ChartObjects
        ' The index, which may be a number, a name or omitted, goes through MissingHelper.Resolve
        ' unchanged in type.
        Return GetChildObject(Of ChartObjects)(COMObject.ChartObjects(MissingHelper.Resolve(index)))
    End Function

    Public Overloads Function Clone() As IWorksheet Implements IWorksheet.Clone
        ' Relies on the base Clone returning a Worksheet instance; CType throws an
        ' InvalidCastException otherwise.
        Return CType(MyBase.Clone(), Worksheet)
    End Function

    Public ReadOnly Property CodeName As String Implements IWorksheet.CodeName
        Get
            Return COMObject.CodeName
        End Get
    End Property

    Public ReadOnly Property Columns(Optional ByVal index As Integer = 0) As IRange Implements IWorksheet.Columns
        Get
            ' Since index is an Integer, Nothing here is 0, so Columns(0) and Columns() both
            ' return every column.
            If index = Nothing Then
                Return GetChildObject(Of Range)(COMObject.Columns)
            Else
                Return GetChildObject(Of Range)(COMObject.Columns(index))
            End If
        End Get
    End Property

    Public Sub Copy(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing) Implements IWorksheet.Copy

        ' Be careful if accessing any property here as doing so will cause trouble when undoing (ctrl+z)
        ' (i.e. do not access methods where the second point below is relevant)

        ' This behaviour means that Excel will try and put the copied sheet as the sheet before the Worksheet called (the next step when undoing will be to delete what was previously countered as a "copy" as a "delete").
        ' If before is not specified, then the existing sheet is deleted, and replaced with the copied sheet.
        ' However, what is returned by the COM interface on the sheet object is an object pointing to the new sheet - which
        ' has removed the "old" sheet object.
        Dim beforeNative = If(before Is Nothing, MissingHelper.Resolve(before), If(TypeOf before Is Worksheet, CType(before, Worksheet).NativeObject, before))
        ' For both before and after, Nothing goes through MissingHelper.Resolve and a Worksheet
        ' wrapper is unwrapped to its COM object. Any other IWorksheet implementation is passed to
        ' COM as it is.
        Dim afterNative = If(after Is Nothing, MissingHelper.Resolve(after), If(TypeOf after Is Worksheet, CType(after, Worksheet).NativeObject, after))
        ' Late binding matches member names without regard to case, so the lower-case copy reaches
        ' the COM Copy method.
        COMObject.copy(beforeNative, afterNative)
    End Sub

    Public Sub Delete() Implements IWorksheet.Delete
        COMObject.Delete()
    End Sub

    Public Property EnableCalculation As Boolean Implements IWorksheet.EnableCalculation
        Get
            Return COMObject.EnableCalculation
        End Get
        Set(value As Boolean)
            COMObject.EnableCalculation = value
        End Set
    End Property

    Public Function Evaluate(text As String) As Object Implements IWorksheet.Evaluate
        Dim evaluated As Object = COMObject.Evaluate(text)
        ' TypeName reports the COM class name. A Range result is rewrapped through its Cells,
        ' while numbers, strings and error values come back raw.
        If TypeName(evaluated) = "Range" Then
            Return GetChildObject(Of Range)(evaluated.Cells)
        Else
            Return evaluated
        End If
    End Function

    Public ReadOnly Property Index As Integer Implements IWorksheet.Index
        Get
            Return COMObject.Index
        End Get
    End Property

    ''' <summary>
    ''' The handler runs when this sheet is deactivated, as the application's SheetDeactivate
    ''' relays it.
    ''' </summary>
    Public Sub Hook_Deactivate(handler As EventHandler) Implements IWorksheet.Hook_Deactivate
        ' The application stores the handler under the id that GetCOMObjectId gives for this
        ' sheet's COM object, not under this wrapper instance.
        Global.Fenmetia.Insight.ExcelDnaCOMProvider.Application.AddSheetDeactivateHandler(GetCOMObjectId(COMObject), handler)
    End Sub

    Public ReadOnly Property FilterMode As Boolean Implements IWorksheet.FilterMode
        Get
            Return COMObject.FilterMode
        End Get
    End Property

    Public ReadOnly Property Hyperlinks As IHyperlinks Implements IWorksheet.Hyperlinks
        Get
            Return GetChildObject(Of Hyperlinks)(COMObject.Hyperlinks)
        End Get
    End Property

    Public ReadOnly Property ProtectContents As Boolean Implements IWorksheet.ProtectContents
        Get
            Return COMObject.ProtectContents
        End Get
    End Property

    Public ReadOnly Property ListObjects As IListObjects Implements IWorksheet.ListObjects
        Get
            Return GetChildObject(Of ListObjects)(COMObject.ListObjects)
        End Get
    End Property

    Public Property Name As String Implements IWorksheet.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public ReadOnly Property Names As INames Implements IWorksheet.Names
        Get
            ' Do as we were doing before with a MyClasses module - so that we get all the COM properties right
            _callCount = _callCount + 1
            Return GetChildObject(Of Names)(COMObject.Names)
        End Get
    End Property

    Public ReadOnly Property OLEObjects As IOLEObjects Implements IWorksheet.OLEObjects
        Get
            Return GetChildObject(Of OLEObjects)(COMObject.OLEObjects)
        End Get
    End Property

    Public ReadOnly Property PageSetup As IPageSetup Implements IWorksheet.PageSetup
        Get
            Return GetChildObject(Of PageSetup)(COMObject.PageSetup)
        End Get
    End Property

    Public ReadOnly Property Parent As IWorkbook Implements IWorksheet.Parent
        Get
            Return GetChildObject(Of Workbook)(COMObject.Parent)
        End Get
    End Property

    ' Said by the docs to be a range object, but treated in the macros as being on the sheet
    Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Boolean = False) Implements IWorksheet.Paste
        ' Only Destination is resolved; Link is always sent as an explicit Boolean.
        COMObject.Paste(MissingHelper.Resolve(Destination), Link)
    End Sub

    Public Function PivotTables() As IPivotTables Implements IWorksheet.PivotTables
        Return GetChildObject(Of PivotTables)(COMObject.PivotTables)
    End Function

    Public Sub PrintOut(Optional ByVal from As Object = Nothing, Optional ByVal [to] As Object = Nothing, Optional ByVal copies As Object = Nothing, Optional ByVal preview As Object = Nothing, Optional ByVal printToFile As Object = Nothing, Optional ByVal collate As Object = Nothing, Optional ByVal prToFileName As Object = Nothing, Optional ByVal ignorePrintAreas As Object = Nothing) Implements IWorksheet.PrintOut
        ' All eight arguments are resolved and passed in the positional order of the COM PrintOut
        ' call. Any of them can be omitted on its own.
        COMObject.PrintOut(MissingHelper.Resolve(from), MissingHelper.Resolve([to]), MissingHelper.Resolve(copies), MissingHelper.Resolve(preview), MissingHelper.Resolve(printToFile), MissingHelper.Resolve(collate), MissingHelper.Resolve(prToFileName), MissingHelper.Resolve(ignorePrintAreas))
    End Sub

    Public Sub Protect(Optional Password As String = Nothing, Optional DrawingObjects As Boolean = False, Optional Contents As Boolean = True, Optional Scenarios As Boolean = True, Optional UserInterfaceOnly As Boolean = False, Optional AllowFormattingCells As Boolean = False, Optional AllowFormattingColumns As Boolean = False, Optional AllowFormattingRows As Boolean = False, Optional AllowInsertingColumns As Boolean = False, Optional AllowInsertingRows As Boolean = False, Optional AllowInsertingHyperlinks As Boolean = False, Optional AllowDeletingColumns As Boolean = False, Optional AllowDeletingRows As Boolean = False, Optional AllowSorting As Boolean = False, Optional AllowFiltering As Boolean = False, Optional AllowUsingPivotTables As Boolean = False) Implements IWorksheet.Protect
        ' Every flag is sent explicitly, so an omitted argument takes this method's default rather
        ' than Excel's own. Contents and Scenarios therefore default to True and all Allow flags
        ' to False.
        COMObject.Protect(MissingHelper.Resolve(Password), DrawingObjects, Contents, Scenarios, UserInterfaceOnly, AllowFormattingCells, AllowFormattingColumns, AllowFormattingRows, AllowInsertingColumns, AllowInsertingRows, AllowInsertingHyperlinks, AllowDeletingColumns, AllowDeletingRows, AllowSorting, AllowFiltering, AllowUsingPivotTables)
    End Sub

    Public ReadOnly Property Range(cell1 As IRange, cell2 As IRange) As IRange Implements IWorksheet.Range
        Get
            ' cell1 is required; a Nothing cell1 fails here when NativeObject is read. cell2 may
            ' be Nothing, in which case Nothing goes through MissingHelper.Resolve and the range
            ' is cell1 alone.
            Dim cell1Native = cell1.NativeObject
            Dim cell2Native As Object = Nothing
            If Not cell2 Is Nothing Then cell2Native = cell2.NativeObject
            Return GetChildObject(Of Range)(COMObject.Range(cell1Native, MissingHelper.Resolve(cell2Native)))
        End Get
    End Property

    Public ReadOnly Property Range(reference As String) As IRange Implements IWorksheet.Range
        Get
            ' The reference text, for example "A1:C10" or a defined name, is handed to Excel
            ' unparsed.
            Return GetChildObject(Of Range)(COMObject.Range(reference))
        End Get
    End Property

    Public ReadOnly Property Range(row As Integer, column As Integer) As IRange Implements IWorksheet.Range
        Get
            ' A single cell is built as a one-by-one block so that it gets the same bounds checks
            ' as the four-index form.
            Return Range(row, row, column, column)
        End Get
    End Property

    Public ReadOnly Property Range(rowFirst As Integer, rowLast As Integer, columnFirst As Integer, columnLast As Integer) As IRange Implements IWorksheet.Range
        Get
            ' Unlike Cells, these indexes are 1-based and 0 is rejected. No check requires first
            ' to be at most last.
            If rowFirst < 1 OrElse rowFirst > MaxRowIndex Then
                Throw New ArgumentOutOfRangeException("rowFirst")
            End If
            If columnFirst < 1 OrElse columnFirst > MaxColIndex Then
                Throw New ArgumentOutOfRangeException("columnFirst")
            End If
            If rowLast < 1 OrElse rowLast > MaxRowIndex Then
                Throw New ArgumentOutOfRangeException("rowLast")
            End If
            If columnLast < 1 OrElse columnLast > MaxColIndex Then
                Throw New ArgumentOutOfRangeException("columnLast")
            End If

            ' The block is spanned by its two corner cells. For example, Range(2, 4, 1, 3) joins
            ' Cells(2, 1) and Cells(4, 3), covering rows 2 to 4 of columns 1 to 3.
            Return GetChildObject(Of Range)(COMObject.Range(COMObject.Cells(rowFirst, columnFirst), COMObject.Cells(rowLast, columnLast)))
        End Get
    End Property

    Public ReadOnly Property Rows(Optional ByVal index As Integer = 0) As IRange Implements IWorksheet.Rows
        Get
            ' As in Columns, an index of 0 or an omitted index returns every row.
            If index = Nothing Then
                Return GetChildObject(Of Range)(COMObject.rows)
            Else
                Return GetChildObject(Of Range)(COMObject.rows(index))
            End If
        End Get
    End Property

    Public Sub [Select](Optional Replace As Boolean = True) Implements IWorksheet.Select
        ' With Replace left True, this sheet replaces the current selection.
        COMObject.Select(Replace)
    End Sub

    Public ReadOnly Property Shapes As IShapes Implements IWorksheet.Shapes
        Get
            Return GetChildObject(Of Shapes)(COMObject.Shapes)
        End Get
    End Property

    Public Sub ShowAllData() Implements IWorksheet.ShowAllData
        COMObject.ShowAllData()
    End Sub

    Public Property StandardHeight As Double Implements IWorksheet.StandardHeight
        Get
            Return COMObject.StandardHeight
        End Get
        Set(value As Double)
            COMObject.StandardHeight = value
        End Set
    End Property

    Public Property StandardWidth As Double Implements IWorksheet.StandardWidth
        Get
            Return COMObject.StandardWidth
        End Get
        Set(value As Double)
            COMObject.StandardWidth = value
        End Set
    End Property

    Public Sub Unprotect(Optional Password As String = Nothing) Implements IWorksheet.Unprotect
        COMObject.Unprotect(MissingHelper.Resolve(Password))
    End Sub

    Public ReadOnly Property UsedRange As IRange Implements IWorksheet.UsedRange
        Get
            Return GetChildObject(Of Range)(COMObject.UsedRange)
        End Get
    End Property

    Public Property Visible As xlSheetVisibility Implements IWorksheet.Visible
        Get
            Return COMObject.Visible
        End Get
        Set(value As xlSheetVisibility)
            COMObject.Visible = value
        End Set
    End Property

    Public Sub New(ByVal COMWorksheet As Object)
        ' A sheet built this way has no parent ExcelObject.
        Me.New(COMWorksheet, Nothing)
    End Sub

    Public Sub New(ByVal COMWorksheet As Object, ByVal parent As ExcelObject)
        MyBase.New(COMWorksheet, parent)
    End Sub

    ''' <summary>
    ''' Copy uses this to hand the raw COM worksheet back to Excel when a Worksheet wrapper is given
    ''' as before or after.
    ''' </summary>
    Friend ReadOnly Property NativeObject As Object
        Get
            Return COMObject
        End Get
    End Property

    Public ReadOnly Property MaxRowIndex() As Integer
        Get
            If _maxRowIndex = -1 Then
                ' The length of a full column equals the sheet's row count, so the limit follows
                ' the workbook's actual grid size rather than a fixed constant. It is read from
                ' COM only once per wrapper.
                _maxRowIndex = COMObject.Cells(1).EntireColumn.Rows.Count
            End If
            Return _maxRowIndex
        End Get
    End Property

    Public ReadOnly Property MaxColIndex() As Integer
        Get
            If _maxColIndex = -1 Then
                ' The width of a full row gives the column count, and it is cached the same way as
                ' MaxRowIndex.
                _maxColIndex = COMObject.Cells(1).EntireRow.Columns.Count
            End If
            Return _maxColIndex
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The name is read from COM on each call, so a rename shows up at once.
        Return COMObject.Name
    End Function

End Class
