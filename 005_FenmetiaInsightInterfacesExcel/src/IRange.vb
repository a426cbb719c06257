Imports System.Reflection
Imports Fenmetia.Insight.Interfaces.Excel.Enumerations


''' <summary>
''' Represents a cell, a row, a column, a selection of cells.
''' </summary>
<DefaultMember("Item")>
Public Interface IRange
    Inherits IExcelObject
    Inherits IEnumerable(Of IRange)


#Region "Methods"

    ''' <summary>
    ''' Clones a range.
    ''' </summary>
    ''' <returns>The cloned range.</returns>
    Function Clone() As IRange

    ''' <summary>
    ''' Activates a single cell inside a specified range.
    ''' </summary>
    Overloads Sub Activate()

    ''' <summary>
    ''' Creates fill cells using a pattern in the source Range object.
    ''' </summary>
    ''' <param name="destination">Optional</param>
    ''' <param name="type">Optional</param>
    Overloads Sub AutoFill(ByVal destination As IRange, Optional ByVal type As XlAutoFillType = XlAutoFillType.xlFillDefault)

    ''' <summary>
    ''' Fills this range with the formulas of the source range, adjusted as a fill would adjust them.
    ''' </summary>
    ''' <param name="source">The range whose formulas are filled into this one.</param>
    Sub AutoFillFormulas(ByVal source As IRange)

    ''' <summary>
    ''' Filters a list using AutoFilter.
    ''' </summary>
    ''' <param name="field">Integer that states which field number from the left within the autofilter to filter on.</param>
    ''' <param name="criteria1">String. The value to filter by. Can use wildcards such as * and ?</param>
    ''' <param name="operator">The operator to use in combination with criteria2 and criteria1</param>
    ''' <param name="criteria2">The second value to filter with. Must be used with operator.</param>
    ''' <param name="visibleDropDown">Bool: Dropdown will be visible (True by default)</param>
    ''' <exception cref="System.InvalidOperationException">When called on a whole column or erroneous related inputs will throw this exception.</exception>
    Overloads Sub AutoFilter(Optional ByVal field As Integer = 0, Optional ByVal criteria1 As Object = Nothing, Optional ByVal [operator] As XlAutoFilterOperator = XlAutoFilterOperator.NotSet, Optional ByVal criteria2 As Object = Nothing, Optional ByVal visibleDropDown As Boolean = True)


    ''' <summary>
    ''' Changes the width of the columns or the height of the rows in the Range to achieve the best fit.
    ''' </summary>
    Overloads Sub AutoFit()


    ''' <summary>
    ''' Performs a calculation on a specified Range object.
    ''' </summary>
    Overloads Sub Calculate()


    ''' <summary>
    ''' Clears all contents and formatting from the specified cell range.
    ''' </summary>
    Overloads Sub Clear()


    ''' <summary>
    ''' Clears the contents of a range.
    ''' </summary>
    Overloads Function ClearContents() As Object

    ''' <summary>
    ''' Clears the formatting of the Range object.
    ''' </summary>
    Overloads Function ClearFormats() As Object

    ''' <summary>
    ''' Clears the outline for the specified Range.
    ''' </summary>
    Overloads Sub ClearOutline()

    ''' <summary>
    ''' Copies a range.
    ''' </summary>
    ''' <param name="Destination">Optional</param>
    ''' <returns>The object to copy to.</returns>
    Overloads Function Copy(Optional ByVal Destination As Object = Nothing) As Object

    ''' <summary>
    ''' Cuts the specified range of cells from the worksheet and places them on the Clipboard.
    ''' </summary>
    ''' <param name="destination">The object.</param>
    Overloads Function Cut(Optional ByVal destination As IRange = Nothing) As Object

    ''' <summary>
    ''' Deletes the contents of a range.
    ''' </summary>
    ''' <param name="shift">Optional enumerator</param>
    Overloads Function Delete(Optional ByVal shift As XlDeleteShiftDirection = CType(0, XlDeleteShiftDirection)) As Object

    ''' <summary>
    ''' Marks a cell as requiring calculation the next time a calculation is performed. You must generally use the MarkDirty method on the specified Range object.
    ''' </summary>
    Overloads Sub Dirty()

    ''' <summary>
    ''' Finds specific information in a Range.
    ''' </summary>
    '''<remarks>As this is COM Interoperable, this will not behave like a standard ValueType.</remarks>
    Overloads Function Find(ByVal What As Object, Optional ByVal After As Object = Nothing, Optional ByVal LookIn As XlFindLookIn = XlFindLookIn.xlValues, Optional ByVal LookAt As XlLookAt = XlLookAt.xlPart, Optional ByVal SearchOrder As XlSearchOrder = XlSearchOrder.xlByRows, Optional ByVal SearchDirection As XlSearchDirection = XlSearchDirection.xlNext, Optional ByVal MatchCase As Boolean = False, Optional ByVal MatchByte As Boolean = False, Optional ByVal SearchFormat As Object = Nothing) As IRange

    ''' <summary>
    ''' Continues a search that was begun with the Find method.
    ''' </summary>
    ''' <param name="After">Optional criteria.</param>
    Overloads Function FindNext(Optional ByVal After As IRange = Nothing) As IRange

    ''' <summary>
    ''' Groups rows or columns.
    ''' </summary>
    Overloads Sub Group()



    ''' <summary>
    ''' Inserts a cell or range of cells into the worksheet or macro sheet and shifts other cells away to make space.
    ''' </summary>
    ''' <param name="shift">The direction to shift the cells (optional)</param>
    ''' <param name="copyOrigin">The fill format (optional)</param>
    ''' <returns>The inserted range.</returns>
    Overloads Function Insert(Optional ByVal shift As XlInsertShiftDirection = CType(0, XlInsertShiftDirection), Optional ByVal copyOrigin As XlInsertFormatOrigin = XlInsertFormatOrigin.xlFormatFromLeftOrAbove) As Object


    ''' <summary>
    ''' Merges the cells in the specified Range object into a single cell. The data gets aligned in the top left corner.
    ''' </summary>
    Overloads Sub Merge(Optional ByVal across As Boolean = False)

    ''' <summary>
    ''' Navigates a tracer arrow for the range to the precedent, dependent, or error-causing cell or cells.
    ''' </summary>
    ''' <param name="towardPrecedent">Specifies the direction to navigate.</param>
    ''' <param name="ArrowNumber">Specifies the arrow number to navigate.</param>
    ''' <param name="LinkNumber">Specifies the link number to navigate.</param>
    Overloads Function NavigateArrow(Optional ByVal towardPrecedent As Boolean = False, Optional ByVal ArrowNumber As Integer = 0, Optional ByVal LinkNumber As Integer = 0) As IRange

    ''' <summary>
    ''' Gets a range that is offset from the specified range.
    ''' </summary>
    ''' <param name="rowOffset">The number of rows to offset the range.</param>
    ''' <param name="columnOffset">The number of columns to offset the range.</param>
    Overloads Function Offset(Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0) As IRange

    ''' <summary>
    ''' Pastes a range that has been copied into the specified range.
    ''' </summary>
    ''' <param name="paste">The part of the range to be pasted.</param>
    ''' <param name="operation">The paste operation.</param>
    ''' <param name="Skipblanks">True to have blank cells in the range on the Clipboard not be pasted into the destination range.</param>
    ''' <param name="transpose">True to transpose rows and columns when the range is pasted.</param>
    Overloads Sub PasteSpecial(Optional ByVal paste As XlPasteType = XlPasteType.xlPasteAll, Optional ByVal operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional ByVal Skipblanks As Boolean = False, Optional ByVal transpose As Boolean = False)

    ''' <summary>
    ''' Removes subtotals from a list.
    ''' </summary>
    Overloads Sub RemoveSubtotal()

    ''' <summary>
    ''' Replaces characters in cells within the specified range.
    ''' </summary>
    ''' <returns>True if the replacement succeeded.</returns>
    Overloads Function Replace(ByVal What As Object, ByVal Replacement As Object, Optional ByVal LookAt As XlLookAt = XlLookAt.xlPart, Optional ByVal SearchOrder As Object = Nothing, Optional ByVal MatchCase As Boolean = False, Optional ByVal MatchByte As Boolean = False, Optional ByVal SearchFormat As Object = Nothing, Optional ByVal ReplaceFormat As Object = Nothing) As Boolean

    ''' <summary>
    ''' Selects the specified object. For ranges, selects the range on the worksheet.
    ''' </summary>
    Overloads Sub [Select]()

    ''' <summary>
    ''' Scrolls the active window to show the Range object.
    ''' </summary>
    Overloads Sub Show()

    ''' <summary>
    ''' Draws tracer arrows to the direct dependents of the range.
    ''' </summary>
    ''' <param name="remove">True to remove one level of tracer arrows to direct dependents.</param>
    Overloads Sub ShowDependents(Optional ByVal remove As Boolean = False)

    ''' <summary>
    ''' Draws tracer arrows to the direct precedents of the range.
    ''' </summary>
    ''' <param name="remove">True to remove one level of tracer arrows to direct precedents.</param>
    Overloads Sub ShowPrecedents(Optional ByVal remove As Boolean = False)

    ''' <summary>
    ''' Sorts the range of values.
    ''' </summary>
    Overloads Sub Sort(Optional ByVal key1 As Object = Nothing,
   Optional ByVal order1 As XlSortOrder = XlSortOrder.NotSet,
   Optional ByVal key2 As Object = Nothing,
   Optional ByVal type As Object = Nothing,
   Optional ByVal order2 As XlSortOrder = XlSortOrder.NotSet,
   Optional ByVal key3 As Object = Nothing,
   Optional ByVal order3 As XlSortOrder = XlSortOrder.NotSet,
   Optional ByVal header As XlYesNoGuess = XlYesNoGuess.xlNo,
   Optional ByVal orderCustom As Integer = 0,
   Optional ByVal matchCase As Boolean? = Nothing,
   Optional ByVal orientation As XlSortOrientation = XlSortOrientation.NotSet,
   Optional ByVal sortMethod As Object = Nothing,
   Optional ByVal dataOption1 As XlSortDataOption = XlSortDataOption.xlSortNormal,
   Optional ByVal dataOption2 As XlSortDataOption = XlSortDataOption.xlSortNormal,
   Optional ByVal dataOption3 As XlSortDataOption = XlSortDataOption.xlSortNormal)

    ''' <summary>
    ''' Returns a Range object that represents all the cells that match the specified type and value.
    ''' </summary>
    Overloads Function SpecialCells(ByVal type As XlCellType, Optional ByVal value As XlSpecialCellsValue = XlSpecialCellsValue.xlErrors Or XlSpecialCellsValue.xlLogical Or XlSpecialCellsValue.xlNumbers Or XlSpecialCellsValue.xlTextValues) As IRange


    ''' <summary>
    ''' Ungroups rows or columns.
    ''' </summary>
    Overloads Sub Ungroup()


#End Region

#Region "Properties"


    ''' <summary>
    ''' Returns a Range object that represents a cell or a range of cells.
    ''' </summary>
    ''' <param name="rowAbsolute">Indicates whether the row portion of the returned address or range is absolute. True by default.</param>
    ''' <param name="columnAbsolute">Indicates whether the column portion of the returned address or range is absolute. True by default.</param>
    ''' <param name="referenceStyle"> Indicates whether the address is in A1-style notation or R1C1
    '''   notation, using an XlReferenceStyle constant. A1-style notation is the
    '''   default.</param>
    ''' <param name="external">Indicates whether the returned object includes the document name. If
    '''   True, the address includes the document name as an external reference to
    '''   an external worksheet or workbook, such as
    '''   ```[Book1]Lists!A1:B2```. The ```rangeRelativeTo``` argument is invalid
    '''   when ```external``` is True. Default value is False.</param>
    ''' <param name="relativeTo"> If ```referenceStyle``` is xlR1C1, the
    '''   rowAbsolute and columnAbsolute arguments determine whether the returned
    '''   reference is absolute or relative. The default value for all three
    '''   arguments is true, which returns an absolute reference. If
    '''   ```referenceStyle``` is xlA1, the rowAbsolute and columnAbsolute arguments
    '''   have no effect. The address is always absolute. Value can be either
    '''   xlRelative or xlAbsolute.
    '''</param>
    ReadOnly Property Address(Optional ByVal rowAbsolute As Boolean = True,
                         Optional ByVal columnAbsolute As Boolean = True,
                         Optional ByVal referenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1,
                         Optional ByVal external As Boolean = False,
                         Optional ByVal relativeTo As IRange = Nothing) As String

    ''' <summary>
    ''' Returns an Areas collection which in turn contains a list of single range which refers to a single contiguous block of cells.
    ''' </summary>
    ''' <remarks>In this object, the range is seen as one rectangular selection, even though it contains multiple areas.</remarks>
    ReadOnly Property Areas As IAreas

    ''' <summary>
    ''' Returns a single border of the range.
    ''' </summary>
    ''' <param name="index">The border to retrieve.</param>
    ReadOnly Property Borders(ByVal index As XlBordersIndex) As IBorder

    ''' <summary>
    ''' Returns the Borders collection.
    ''' </summary>
    ReadOnly Property Borders As IBorder

    ''' <summary>
    ''' Returns the current range.
    ''' </summary>
    ReadOnly Property Cells As IRange

    ''' <summary>
    ''' Gets the number of the first column in the first area of the specified range. An integer is returned. 
    ''' Read-only.
    ''' </summary>
    ReadOnly Property Column As Integer

    ''' <summary>
    ''' Gets the number of columns in the specified range.
    ''' </summary>
    ReadOnly Property ColumnCount As Integer

    ''' <summary>
    ''' Gets the number of the first column in the first area of the specified range. An integer is returned. 
    ''' Read-only.
    ''' </summary>
    ReadOnly Property ColumnFirst As Integer

    ''' <summary>
    ''' Gets the number of the last column in the first area of the specified range. An integer is returned. 
    ''' Read-only.
    ''' </summary>
    ReadOnly Property ColumnLast As Integer

    ''' <summary>
    ''' Collection object that represents a column in the specified range. 
    ''' </summary>
    ''' <param name="index">Optional set to 0 by default.</param>
    ReadOnly Property Columns(Optional [index] As Integer = 0) As IRange

    ''' <summary>
    ''' Gets or sets a value The width of all the columns in the specified range, in units of the width of the zero
    ''' character in the Normal style.
    ''' </summary>
    Property ColumnWidth As Double

    ''' <summary>
    ''' Gets the number of objects in the collection.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets the current region.
    ''' </summary>
    ReadOnly Property CurrentRegion As IRange

    ''' <summary>
    ''' Gets a value that indicates the cells that reference the cell or cells in the specified range.
    ''' </summary>
    ReadOnly Property Dependents As IRange

    ''' <summary>
    ''' Returns a Range object that represents the cell at the end of the region that contains the source range.
    ''' Equivalent to pressing End+UP ARROW, End+DOWN ARROW, End+LEFT ARROW, or End+RIGHT ARROW.
    '''  <example>
    '''     ```<code>
    ''' With Worksheets(1).Range("B2")
    '''     Debug.WriteLine(.End(XlDirection.xlDown).Address())
    ''' End With
    '''     </code>```
    ''' </example>
    ''' </summary>
    ReadOnly Property [End](ByVal xlDirection As XlDirection) As IRange

    ''' <summary>
    ''' Gets a Range object that represents the entire column (or columns).
    ''' </summary>
    ReadOnly Property EntireColumn As IRange

    ''' <summary>
    ''' Gets a Range object that represents the entire row (or rows).
    ''' </summary>
    ReadOnly Property EntireRow As IRange

    ''' <summary>
    ''' Gets a Font object that represents the font of the specified object.
    ''' </summary>
    ReadOnly Property Font As IFont

    ''' <summary>
    ''' Gets the conditional formats of the range.
    ''' </summary>
    ReadOnly Property FormatConditions As IFormatConditions

    ''' <summary>
    ''' Gets or sets the formula for the Object.
    ''' </summary>
    Property Formula As Object

    ''' <summary>
    ''' Gets or sets the formula for the range. Data returned in the language of Microsoft Excel.
    ''' </summary>
    Property Formula2 As Object

    ''' <summary>
    ''' Gets or sets a value that represents the formula of the range in the language of the user.
    ''' </summary>
    Property FormulaLocal As Object

    ''' <summary>
    ''' Gets or sets a value that represents the formula of the range in the language of the user.
    ''' </summary>
    Property Formula2Local As Object

    ''' <summary>
    ''' Gets a value that ... if True, all cells in the specified range contain formulas; if False, none of the cells contains a formula; otherwise, null.
    ''' </summary>
    ReadOnly Property HasFormula As Boolean?

    ''' <summary>
    ''' Gets or sets a value that represents the height of the Range object. in points.
    ''' </summary>
    Property Height As Double


    ''' <summary>
    ''' Gets or sets the horizontal alignment.
    ''' </summary>
    Property HorizontalAlignment As XlHAlign


    ''' <summary>
    ''' Gets an Interior object that represents the interior of the specified object.
    ''' </summary>
    ReadOnly Property Interior As IInterior

    ''' <summary>
    ''' Cell or range within this range.
    ''' </summary>
    ''' <param name="rowIndex">Integer: Row reference</param>
    ''' <param name="columnIndex">Integer: Column Reference</param>
    ''' <returns>Range String: "<paramref name="rowIndex"/>:<paramref name="columnIndex"/>"</returns>
    ReadOnly Property Item(ByVal rowIndex As Integer,
    Optional ByVal columnIndex As Integer = -1) As IRange


    ''' <summary>
    ''' Gets or sets the vertical alignment.
    ''' </summary>
    Property VerticalAlignment As XlVAlign

    ''' <summary>
    ''' Gets or sets a value that indicates whether to hide the objects in the if True, the object is hidden.
    ''' </summary>
    Property Hidden As Boolean

    ''' <summary>
    ''' Gets or sets a value between 0 and 15 that indicates the number of times the text is indented when the text is horizontally aligned at 
    ''' the left edge (xlLeft) or at the right edge (xlRight) of a cell or range of cells.
    ''' </summary>
    Property IndentLevel As Integer

    ''' <summary>
    ''' Gets or sets the distance, in points, from the left edge of column A to the left edge of the range.
    ''' </summary>
    Property Left As Double

    ''' <summary>
    ''' Gets a ListObject object for the specified ListRow or ListColumn.
    ''' </summary>
    ReadOnly Property ListObject As IListObject

    ''' <summary>
    ''' Gets or sets a value that indicates whether a user can edit a range of cells when the sheet is protected.
    ''' </summary>
    Property Locked As Object


    ''' <summary>
    ''' Gets the range that define the boundary of the merged cell.
    ''' </summary>
    ReadOnly Property MergeArea As IRange

    ''' <summary>
    ''' Gets a value that represents properties of the Range object that indicate whether cells have been merged.
    ''' </summary>
    ReadOnly Property MergeCells As Object

    ''' <summary>
    ''' Gets the underlying Interop object of the COM system.
    ''' </summary>
    ReadOnly Property NativeObject As Object

    ''' <summary>
    ''' Gets or sets the text of the note (cell comment) of the first cell.
    ''' </summary>
    Property Note As String

    ''' <summary>
    ''' Gets or sets a value that represents format code for the object.
    ''' </summary>
    Property NumberFormat As String

    ''' <summary>
    ''' Gets or sets the outline level.
    ''' </summary>
    Property OutlineLevel As Object


    ''' <summary>
    ''' Resizes the range to the given row and column.
    ''' </summary>
    ''' <param name="rowSize">The number of rows in the new range.</param>
    ''' <param name="columnSize">The number of columns in the new range.</param>
    ReadOnly Property Resize(ByVal rowSize As Integer, ByVal columnSize As Integer) As IRange


    ''' <summary>
    ''' Gets the number of the first row in the first area of the specified range. An integer is returned. Read-only.
    ''' </summary>
    ReadOnly Property Row As Integer

    ''' <summary>
    ''' Gets the number of rows in the specified range.
    ''' </summary>
    ReadOnly Property RowCount As Integer

    ''' <summary>
    ''' Gets the number of the first row in the first area of the specified range. An integer is returned. Read-only.
    ''' </summary>
    ReadOnly Property RowFirst As Integer

    ''' <summary>
    ''' Gets or sets a value that represents the height, in points, of the Range
    ''' </summary>
    Property RowHeight As Double

    ''' <summary>
    ''' Gets the number of the last row in the first area of the specified range. An integer is returned. Read-only.
    ''' </summary>
    ReadOnly Property RowLast As Integer

    ''' <summary>
    ''' Gets a Range object that represents a row (or rows) in the specified range.
    ''' </summary>
    ReadOnly Property Rows(Optional [index] As Integer = 0) As IRange


    ''' <summary>
    ''' Gets or sets a value that indicates whether to show detail for the PivotTable field.
    ''' </summary>
    Property ShowDetail As Boolean

    ''' <summary>
    ''' Gets the text of a cell.
    ''' </summary>
    ReadOnly Property Text As String

    ''' <summary>
    ''' Gets or sets the distance, in points, from the top edge of row 1 to the top edge of the range.
    ''' </summary>
    Property Top As Double

    ''' <summary>
    ''' Gets the validation portion of this range.
    ''' </summary>
    ReadOnly Property Validation As IValidation

    ''' <summary>
    ''' Gets or sets a value that represents the value of the range.
    ''' </summary>
    Property Value(Optional RangeValueDataType As XlRangeValueDataType = XlRangeValueDataType.xlRangeValueDefault) As Object

    ''' <summary>
    ''' Gets or sets a value that represents the value of the range.
    ''' </summary>
    Property Value2 As Object


    ''' <summary>
    ''' Gets or sets a value that represents the width, of the specified range, in points.
    ''' </summary>
    Property Width As Double

    ''' <summary>
    ''' Gets the <see cref="IWorksheet"/> object that contains the range object.
    ''' </summary>
    ReadOnly Property Worksheet As IWorksheet


#End Region

End Interface
