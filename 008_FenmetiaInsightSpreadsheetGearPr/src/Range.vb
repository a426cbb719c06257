' Adapts a SpreadsheetGear range to the Insight IRange interface, so callers written against that
' interface can drive a SpreadsheetGear workbook. Most members pass straight through to the
' wrapped native range held in _range. Row and column positions are shifted from SpreadsheetGear's
' zero-based numbering to one-based on the way out, and one-based arguments are shifted back on
' the way in. Any member that yields another range, worksheet or application returns a new wrapper
' around the native result rather than a cached one. The constructor also creates the Font
' wrapper, so Font is tied to the range for the wrapper's lifetime.
Imports Fenmetia.Insight.Interfaces.Excel

Partial Public Class Range
	Inherits ExcelObject
	Implements IRange

#Region "Addendum"
	Public Sub Activate() Implements IRange.Activate
		_range.Activate()
	End Sub

	Public ReadOnly Property Address(Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True, Optional referenceStyle As xlReferenceStyle = xlReferenceStyle.xlA1, Optional external As Boolean = False, Optional relativeTo As IRange = Nothing) As String Implements IRange.Address
		Get
			Return _range.Address
		End Get
	End Property

	Public ReadOnly Property Areas As IAreas Implements IRange.Areas
		Get
			Return New Areas(_range.Areas)
		End Get
	End Property

	Public Sub AutoFit() Implements IRange.AutoFit
		_range.AutoFit()
	End Sub

	Public ReadOnly Property Cells As IRange Implements IRange.Cells
		Get
			Return New Range(_range.Cells)
		End Get
	End Property
	Public Sub Clear() Implements IRange.Clear
		_range.Clear()
	End Sub

	Public Function ClearContents() As Object Implements IRange.ClearContents
		_range.ClearContents()
		Return Nothing
	End Function

	Public Function ClearFormats() As Object Implements IRange.ClearFormats
		_range.ClearFormats()
		Return Nothing
	End Function

	Public Sub ClearOutline() Implements IRange.ClearOutline
		_range.ClearOutline()
	End Sub

	Public Overrides Function Clone() As Object
		Return Me.IRange_Clone
	End Function

	''' <summary>
	''' Wraps the same native range again, so the clone and the original address the same cells; no
	''' cell data is copied.
	''' </summary>
	Private Function IRange_Clone() As IRange Implements IRange.Clone
		Return New Range(_range)
	End Function

	Public ReadOnly Property Column As Integer Implements IRange.Column
		Get
			' SpreadsheetGear columns are zero-based, so the leftmost column A (native 0) is
			' reported as 1.
			Return _range.Column + 1
		End Get
	End Property

	Public ReadOnly Property ColumnCount As Integer Implements IRange.ColumnCount
		Get
			Return _range.ColumnCount
		End Get
	End Property

	Public ReadOnly Property ColumnFirst As Integer Implements IRange.ColumnFirst
		Get
			Return _range.Column + 1
		End Get
	End Property

	Public ReadOnly Property ColumnLast As Integer Implements IRange.ColumnLast
		Get
			' The zero-based first column plus the count gives the one-based last column: native
			' column 2 with 3 columns (C to E) gives 5, which is E.
			Return _range.Column + _range.ColumnCount
		End Get
	End Property
	Public ReadOnly Property Columns(Optional index As Integer = Nothing) As IRange Implements IRange.Columns
		Get
			' An Integer parameter defaulting to Nothing is 0, so omitting the index returns all
			' columns. A positive index picks one column of this range, spanning every row. For
			' example, Columns(2) on a 5-row range becomes Item(0, 1, 4, 1).
			If index > 0 Then
				Return New Range(_range.Item(0, index - 1, _range.RowCount - 1, index - 1))
			Else
				Return New Range(_range.Columns)
			End If
		End Get
	End Property

	Public Property ColumnWidth As Double Implements IRange.ColumnWidth
		Get
			Return _range.ColumnWidth
		End Get
		Set
			_range.ColumnWidth = value
		End Set
	End Property

	Public ReadOnly Property Count As Integer Implements IRange.Count
		Get
			Return _range.Count
		End Get
	End Property

	Public ReadOnly Property EntireColumn As IRange Implements IRange.EntireColumn
		Get
			Return New Range(_range.EntireColumn)
		End Get
	End Property

	Public ReadOnly Property EntireRow As IRange Implements IRange.EntireRow
		Get
			Return New Range(_range.EntireRow)
		End Get
	End Property

	Private _font As IFont = Nothing
	Public ReadOnly Property Font As IFont Implements IRange.Font
		Get
			Return _font
		End Get
	End Property

	Public Property Formula As Object Implements IRange.Formula
		Get
			' A single cell returns its formula directly.
			If _range.CellCount = 1 Then
				Return _range.Formula
			ElseIf _range.HasFormulaDefined AndAlso Not _range.HasFormula Then
				Return Value(XlRangeValueDataType.xlRangeValueDefault)
			Else
				Dim vals(_range.RowCount - 1, _range.ColumnCount - 1) As Object
				For x As Integer = 0 To _range.RowCount - 1
					For y As Integer = 0 To _range.ColumnCount - 1
						vals(x, y) = _range.Item(x, y).Formula
					Next
				Next
				Return vals
			End If
		End Get
		Set
			_range.Formula = value
		End Set
	End Property

	Public ReadOnly Property HasFormula As Boolean? Implements IRange.HasFormula
		Get
			' Nothing is returned when HasFormulaDefined is false, leaving callers to tell that
			' apart from a plain True or False.
			If _range.HasFormulaDefined Then
				Return _range.HasFormula
			End If
			Return Nothing 'N/A indicator
		End Get
	End Property


	Public Property Locked As Object Implements IRange.Locked
		Get
			Return _range.Locked
		End Get
		Set
			' CBool accepts Boolean, numeric and "True"/"False" text. Any other value raises
			' InvalidCastException before the native range is touched.
			_range.Locked = CBool(value)
		End Set
	End Property

	Public Function Offset(Optional rowOffset As Integer = 0, Optional columnOffset As Integer = 0) As IRange Implements IRange.Offset
		Return New Range(_range.Offset(rowOffset, columnOffset))
	End Function

	''' <summary>
	'''   Gets the Item property of the IRange object.
	''' </summary>
	''' <param name="rowIndex">
	'''   Required Integer at position 1.
	''' </param>
	''' <param name="columnIndex">
	'''   Optional Integer at position 2.
	''' </param>
	''' <remarks>
	'''   Item Method of Range  object (Excel)
	''' </remarks>
	Public ReadOnly Property Item(rowIndex As Integer, Optional columnIndex As Integer = -1) As IRange Implements IRange.Item
		Get
			' One-based indices are shifted to zero-based and clamped at 0. Item(3, 2) reads
			' native cell (2, 1). Item(0) and Item(1) both give the first row. The default column
			' of -1 clamps to the first column.
			Return New Range(_range.Item(Math.Max(0, rowIndex - 1), Math.Max(0, columnIndex - 1)))
		End Get
	End Property

	Public Overrides ReadOnly Property Application As IApplication
		Get
			' Builds a new Application wrapper over the range's workbook set on every access.
			Return New Application(_range.WorkbookSet)
		End Get
	End Property

	''' <summary>
	'''   *** Note: for a range of cells this will be the row of the upper-leftmost cell.
	''' </summary>
	''' <returns>
	'''   Returns an Integer value
	''' </returns>
	''' <remarks>
	'''   Row Property of Range  object (Excel)
	''' </remarks>
	Public ReadOnly Property Row As Integer Implements IRange.Row
		Get
			Return _range.Row + 1
		End Get
	End Property

	Public ReadOnly Property RowCount As Integer Implements IRange.RowCount
		Get
			Return _range.RowCount
		End Get
	End Property

	Public ReadOnly Property RowFirst As Integer Implements IRange.RowFirst
		Get
			Return _range.Row + 1
		End Get
	End Property

	Public ReadOnly Property RowLast As Integer Implements IRange.RowLast
		Get
			' The zero-based first row plus the row count gives the one-based last row: native row
			' 4 with 3 rows gives 7.
			Return _range.Row + _range.RowCount
		End Get
	End Property

	Public ReadOnly Property Rows(Optional index As Integer = 0) As IRange Implements IRange.Rows
		Get
			' Mirrors Columns: 0 returns all rows. A positive one-based index returns that single
			' row across every column of this range.
			If index > 0 Then
				Return New Range(_range.Item(index - 1, 0, index - 1, _range.ColumnCount - 1))
			Else
				Return New Range(_range.Rows)
			End If
		End Get
	End Property

	Public Sub [Select]() Implements IRange.Select
		_range.Select()
	End Sub

	Public Function SpecialCells(type As xlCellType, Optional value As xlSpecialCellsValue = xlSpecialCellsValue.xlNumbers Or xlSpecialCellsValue.xlTextValues Or xlSpecialCellsValue.xlLogical Or xlSpecialCellsValue.xlErrors) As IRange Implements IRange.SpecialCells
		Select Case type
			Case xlCellType.xlCellTypeFormulas
				Dim result As IRange = Nothing
				' Walks the range cell by cell through RangeEnumerator. Each cell whose HasFormula
				' is True is merged in, and a Nothing HasFormula counts as false. If no cell
				' qualifies, the result stays Nothing and Nothing is returned.
				For Each cell As IRange In Me
					If cell.HasFormula Then
						If (result Is Nothing) Then
							result = cell
						Else
							result = Application.Union(result, cell)
						End If
					End If
				Next

				Return result
			Case xlCellType.xlCellTypeVisible
				Dim visibleRng As SpreadsheetGear.IRange = Nothing
				' Only row hidden state is checked here. The range is rebuilt from its unhidden
				' rows, so hidden columns stay in the result. If every row is hidden, Nothing is
				' returned rather than an empty range.
				For Each row As SpreadsheetGear.IRange In _range.Rows
					If Not row.Hidden Then
						If (visibleRng Is Nothing) Then
							visibleRng = row
						Else
							visibleRng = visibleRng.Union(row)
						End If
					End If
				Next
				If (visibleRng Is Nothing) Then Return Nothing
				Return New Range(visibleRng)
			Case Else
				Throw New NotImplementedException
		End Select
	End Function

	Public Property Value(Optional RangeValueDataType As XlRangeValueDataType = XlRangeValueDataType.xlRangeValueDefault) As Object Implements IRange.Value
		Get
			Return _range.Value
		End Get
		Set(ByVal value As Object)
			_range.Value = value
		End Set
	End Property


	Public ReadOnly Property Worksheet As IWorksheet Implements IRange.Worksheet
		Get
			Return New Worksheet(_range.Worksheet)
		End Get
	End Property
#End Region


#Region "Range"

	Private _range As SpreadsheetGear.IRange

	''' <summary>
	''' Friend access lets other provider classes reach the native range, as Union and Intersect
	''' below do.
	''' </summary>
	Friend ReadOnly Property SpreadsheetGearRange As SpreadsheetGear.IRange
		Get
			Return _range
		End Get
	End Property

	''' <summary>
	''' Private, so it is reachable only through the IRange interface.
	''' </summary>
	Private ReadOnly Property NativeObject As Object Implements IRange.NativeObject
		Get
			Return _range
		End Get
	End Property

	Friend Sub New(ByVal range As SpreadsheetGear.IRange)
		MyBase.New()
		Me._range = range

		' Font is created once here and reused by every read of the Font property.
		_font = New Font(_range)
	End Sub

#End Region

#Region "IEnumerable(Of IRange)"

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		' The non-generic enumerator delegates to the typed one, so both kinds of For Each see the
		' same RangeEnumerator.
		Return IEnumerable_GetEnumerator()
	End Function

	Private Function IEnumerable_GetEnumerator() As IEnumerator(Of IRange) Implements IEnumerable(Of IRange).GetEnumerator
		Return New RangeEnumerator(Me)
	End Function

#End Region

#Region "Additional methods for use only inthe SpreadsheetGearProvider"

	Friend Function Union(otherRange As Range) As Range
		' Both operands must be this provider's Range, since the native range of the other operand
		' is needed. The result is a fresh wrapper.
		Return New Range(_range.Union(otherRange.SpreadsheetGearRange))
	End Function

	Friend Function Intersect(otherRange As Range) As Range
		Return New Range(_range.Intersect(otherRange.SpreadsheetGearRange))
	End Function

#End Region

End Class
