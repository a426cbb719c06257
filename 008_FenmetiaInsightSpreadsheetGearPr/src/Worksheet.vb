' Wraps a SpreadsheetGear worksheet behind the IWorksheet interface and passes most calls straight
' through to it. Indexes arrive counting from 1 and are turned into SpreadsheetGear's 0-based
' positions. The class keeps the wrapped sheet and its workbook. Properties that hand back related
' objects (Range, Names, PageSetup, Shapes, Workbook, Application) build a new wrapper on every
' call and cache nothing. One constructor adds and names a new sheet in a given workbook. The
' other wraps an existing sheet and takes the workbook from that sheet.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Worksheet
	Inherits ExcelObject
	Implements IWorksheet

	''' <summary>
	''' The workbook that holds the sheet. Copy compares its Name with the target's parent name,
	''' then looks the target sheet up in its Worksheets by name.
	''' </summary>
	Private ReadOnly _parent As SpreadsheetGear.IWorkbook
	''' <summary>
	''' The sheet every member forwards to. It is cast to ISheet for the members that live on that
	''' interface.
	''' </summary>
	Private ReadOnly _worksheet As SpreadsheetGear.IWorksheet

	Public Sub Activate() Implements IWorksheet.Activate
		' Activation is done by selecting the sheet through ISheet.Select.
		DirectCast(_worksheet,SpreadsheetGear.ISheet).Select()
	End Sub

	Public ReadOnly Property AutoFilter() As IAutoFilter Implements IWorksheet.AutoFilter
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public Property AutoFilterMode() As Boolean Implements IWorksheet.AutoFilterMode
		Get
			Return _worksheet.AutoFilterMode
		End Get
		Set(value As Boolean)
			' Only a value of False ever reaches the sheet, so this setter can clear filtering but
			' never turn it on.
			If value = True Then
				Throw New ArgumentException("AutoFilter cannot be turned on by setting the AutoFilterMode property, instead use Range.AutoFilter to create an AutoFilter for a given range","value")
			Else
				_worksheet.AutoFilterMode = value
			End If
		End Set
	End Property

	Public ReadOnly Property Buttons() As IButtons Implements IWorksheet.Buttons
		Get
			Throw New NotSupportedException()
		End Get
	End Property

	Public Sub Calculate() Implements IWorksheet.Calculate
		' Recalculation runs on the whole workbook set the sheet belongs to, not on this sheet
		' alone.
		DirectCast(_worksheet,SpreadsheetGear.ISheet).WorkbookSet.Calculate()
	End Sub

	Public ReadOnly Property Cells(Optional rowIndex As Integer = 0, Optional columnIndex As Integer = 0) As IRange Implements IWorksheet.Cells
		Get
			' With no arguments the result covers every cell of the sheet.
			Dim _range As SpreadsheetGear.IRange = _worksheet.Cells
			' Both indexes count from 1. When only one index is positive, the other is clamped to
			' 0. For example, Cells(3, 2) gives _range(2, 1), which is B3, and Cells(3) gives
			' _range(2, 0), which is A3.
			If rowIndex > 0 OrElse columnIndex > 0 Then
				_range = _range(Math.Max(0, rowIndex - 1), Math.Max(0, columnIndex - 1))
			End If
			Return New Range(_range)
		End Get
	End Property

	Public Function ChartObjects(Optional index As Object = Nothing) As IChartObjects Implements IWorksheet.ChartObjects
		Throw New NotImplementedException()
	End Function

	Public Overrides Function Clone() As Object
		Return IWorksheet_Clone()
	End Function

	Private Function IWorksheet_Clone() As IWorksheet Implements IWorksheet.Clone
		' The clone wraps the same SpreadsheetGear sheet, so edits through either object change
		' the same cells. The parent is derived again by the sheet constructor.
		Return New Worksheet(_worksheet)
	End Function

	Public ReadOnly Property CodeName() As String Implements IWorksheet.CodeName
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public ReadOnly Property Columns(Optional index As Integer = 0) As IRange Implements IWorksheet.Columns
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public Sub Copy(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing) Implements IWorksheet.Copy
		' Exactly one of before or after must be supplied. Xor sends the cases where neither is
		' given or both are given to the NotSupportedException below.
		If before IsNot Nothing Xor after IsNot Nothing Then
			If before IsNot Nothing Then
				' The target must sit in the same workbook, compared by workbook name. The target
				' is then found in _parent by its sheet name.
				If before.Parent.Name = _parent.Name Then
					' The copy is placed directly ahead of the target sheet.
					DirectCast(_worksheet,SpreadsheetGear.ISheet).CopyBefore(DirectCast(_parent.Worksheets(before.Name),SpreadsheetGear.ISheet))
				Else
					Throw New NotSupportedException()
				End If
			ElseIf after IsNot Nothing Then
				If after.Parent.Name = _parent.Name Then
					' The copy is placed directly after the target sheet.
					DirectCast(_worksheet,SpreadsheetGear.ISheet).CopyAfter(DirectCast(_parent.Worksheets(after.Name),SpreadsheetGear.ISheet))
				Else
					Throw New NotSupportedException()
				End If
			End If
		Else
			Throw New NotSupportedException()
		End If
	End Sub

	Public Sub Hook_Deactivate(handler As EventHandler) Implements IWorksheet.Hook_Deactivate
		Throw New NotImplementedException()
	End Sub

	''' <summary>
	''' The position of the sheet in its workbook, from 1.
	''' </summary>
	Public ReadOnly Property Index() As Integer Implements IWorksheet.Index
		Get
			' ISheet.Index counts from 0, so the first sheet gives 0 + 1 = 1.
			Return DirectCast(_worksheet, SpreadsheetGear.ISheet).Index + 1
		End Get
	End Property

	Public Sub Delete() Implements IWorksheet.Delete
		Throw New NotImplementedException()
	End Sub

	Public Property EnableCalculation() As Boolean Implements IWorksheet.EnableCalculation
		Get
			Throw New NotImplementedException()
		End Get
		Set(value As Boolean)
			Throw New NotImplementedException()
		End Set
	End Property

	Public Function Evaluate(text As String) As Object Implements IWorksheet.Evaluate
		' All leading equals signs are stripped before evaluation. For example, "=SUM(A1:A3)" and
		' "SUM(A1:A3)" evaluate alike, and "==1+1" becomes "1+1".
		Return DirectCast(_worksheet,SpreadsheetGear.ISheet).EvaluateValue(text.TrimStart("="c))
	End Function

	Public ReadOnly Property FilterMode() As Boolean Implements IWorksheet.FilterMode
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public ReadOnly Property Hyperlinks() As IHyperlinks Implements IWorksheet.Hyperlinks
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public ReadOnly Property ProtectContents() As Boolean Implements IWorksheet.ProtectContents
		Get
			Return _worksheet.ProtectContents
		End Get
	End Property

	Public ReadOnly Property ListObjects() As IListObjects Implements IWorksheet.ListObjects
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public Property Name() As String Implements IWorksheet.Name
		Get
			Return DirectCast(_worksheet,SpreadsheetGear.ISheet).Name
		End Get
		Set(value As String)
			DirectCast(_worksheet,SpreadsheetGear.ISheet).Name = value
		End Set
	End Property

	Public ReadOnly Property Names() As INames Implements IWorksheet.Names
		Get
			' The names collection is built over this sheet, not over the whole workbook.
			Return New Names(_worksheet)
		End Get
	End Property

	Public ReadOnly Property OLEObjects() As IOLEObjects Implements IWorksheet.OLEObjects
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public ReadOnly Property PageSetup() As IPageSetup Implements IWorksheet.PageSetup
		Get
			Return New PageSetup(_worksheet.PageSetup)
		End Get
	End Property

	Public ReadOnly Property Parent() As IWorkbook Implements IWorksheet.Parent
		Get
			' The wrapper is built from the sheet's own workbook rather than from _parent. Both
			' constructors set _parent to that same workbook.
			Return New Workbook(DirectCast(_worksheet,SpreadsheetGear.ISheet).Workbook)
		End Get
	End Property

	Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Boolean = False) Implements IWorksheet.Paste
		Throw New NotImplementedException()
	End Sub

	Public Function PivotTables() As IPivotTables Implements IWorksheet.PivotTables
		Throw New NotImplementedException()
	End Function

	Public Sub PrintOut(Optional [from] As Object = Nothing, Optional [to] As Object = Nothing, Optional copies As Object = Nothing, Optional preview As Object = Nothing, Optional printToFile As Object = Nothing, Optional collate As Object = Nothing, Optional prToFileName As Object = Nothing, Optional ignorePrintAreas As Object = Nothing) Implements IWorksheet.PrintOut
		Throw New NotImplementedException()
	End Sub

	Public Sub Protect(Optional Password As String = Nothing, Optional DrawingObjects As Boolean = False, Optional Contents As Boolean = True, Optional Scenarios As Boolean = True, Optional UserInterfaceOnly As Boolean = False, Optional AllowFormattingCells As Boolean = False, Optional AllowFormattingColumns As Boolean = False, Optional AllowFormattingRows As Boolean = False, Optional AllowInsertingColumns As Boolean = False, Optional AllowInsertingRows As Boolean = False, Optional AllowInsertingHyperlinks As Boolean = False, Optional AllowDeletingColumns As Boolean = False, Optional AllowDeletingRows As Boolean = False, Optional AllowSorting As Boolean = False, Optional AllowFiltering As Boolean = False, Optional AllowUsingPivotTables As Boolean = False) Implements IWorksheet.Protect
		_worksheet.Protect(Password)
	End Sub

	Public ReadOnly Property Range(cell1 As IRange, cell2 As IRange) As IRange Implements IWorksheet.Range
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public ReadOnly Property Range(reference As String) As IRange Implements IWorksheet.Range
		Get
			' The reference string, such as "A1:C3", is passed to SpreadsheetGear unchanged.
			Return New Range(_worksheet.Range(reference))
		End Get
	End Property

	Public ReadOnly Property Range(row As Integer, column As Integer) As IRange Implements IWorksheet.Range
		Get
			' A single cell is a range whose first and last row are the same, and whose first and
			' last column are the same. For example, Range(2, 3) becomes Range(2, 2, 3, 3), which
			' is cell C2.
			Return Range(row, row, column, column)
		End Get
	End Property

	Public ReadOnly Property Range(rowFirst As Integer, rowLast As Integer, columnFirst As Integer, columnLast As Integer) As IRange Implements IWorksheet.Range
		Get
			' The arguments arrive as row first, row last, column first, column last, counting
			' from 1. SpreadsheetGear takes 0-based (top row, left column, bottom row, right
			' column), so the values are reordered as well as shifted. For example, Range(1, 3, 2,
			' 4) becomes (0, 1, 2, 3), which is B1:D3.
			Return New Range(_worksheet.Range(rowFirst - 1, columnFirst - 1, rowLast - 1, columnLast - 1))
		End Get
	End Property

	Public ReadOnly Property Rows(Optional index As Integer = 0) As IRange Implements IWorksheet.Rows
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Public Sub [Select](Optional Replace As Boolean = True) Implements IWorksheet.Select
		Throw New NotImplementedException()
	End Sub

	Public ReadOnly Property Shapes() As IShapes Implements IWorksheet.Shapes
		Get
			' Each call wraps the sheet's current shapes collection in a new Shapes object.
			Return New Shapes(_worksheet.Shapes)
		End Get
	End Property

	Public Sub ShowAllData() Implements IWorksheet.ShowAllData
		Throw New NotImplementedException()
	End Sub

	Public Property StandardHeight() As Double Implements IWorksheet.StandardHeight
		Get
			Throw New NotImplementedException()
		End Get
		Set(value As Double)
			Throw New NotImplementedException()
		End Set
	End Property

	Public Property StandardWidth() As Double Implements IWorksheet.StandardWidth
		Get
			Throw New NotImplementedException()
		End Get
		Set(value As Double)
			Throw New NotImplementedException()
		End Set
	End Property

	Public Sub Unprotect(Optional Password As String = Nothing) Implements IWorksheet.Unprotect
		' The password is passed through unchanged to the sheet's Unprotect.
		_worksheet.Unprotect(Password)
	End Sub

	Public ReadOnly Property UsedRange() As IRange Implements IWorksheet.UsedRange
		Get
			' The used range is whatever SpreadsheetGear reports for the sheet at the moment of
			' the call, wrapped fresh each time.
			Return New Range(_worksheet.UsedRange)
		End Get
	End Property

	Public Property Visible() As xlSheetVisibility Implements IWorksheet.Visible
		Get
			Throw New NotImplementedException()
		End Get
		Set(value As xlSheetVisibility)
			Throw New NotImplementedException()
		End Set
	End Property

	Friend Sub New(parent As SpreadsheetGear.IWorkbook, name as String)
		_parent=parent
		' A new sheet is added to the given workbook and then renamed. The wrapper therefore owns
		' a sheet that did not exist before this call.
		_worksheet=_parent.Worksheets.Add()
		DirectCast(_worksheet, SpreadsheetGear.ISheet).Name = name
	End Sub

	Public Sub New(sheet as SpreadsheetGear.IWorksheet)
		' A null sheet is rejected here because the next lines dereference it to find its
		' workbook.
		If sheet Is Nothing Then
			Throw New ArgumentNullException("sheet")
		End If
		_worksheet=sheet
		' The parent is taken from the sheet itself, so Copy compares against the workbook that
		' really holds this sheet.
		_parent=DirectCast(sheet,SpreadsheetGear.ISheet).Workbook
	End Sub

	Public Overrides ReadOnly Property Application As IApplication
		Get
			' The application wrapper is built over the sheet's workbook set, the same set that
			' Calculate recalculates.
			Return New Application(DirectCast(_worksheet,SpreadsheetGear.ISheet).WorkbookSet)
		End Get
	End Property
End Class
