' Reads a budget upload sheet from the active Excel workbook into the segment value lists, header
' lists and the two-dimensional value array exposed through IBudgetUploadSheetValues. Load finds
' the worksheet, reads and validates its saved upload settings and named ranges through
' BudgetImportNameManager, and builds a DefinedItemCollection with one DefinedItem per defined
' segment. ProcessItems then fills the segment lists, header lists and ignore index lists from
' each item's actual range. After that the header ranges are checked for position and used to
' locate the block of values, whose size must match the header counts. The nested DefinedItem
' wraps a range with lazily cached cell texts, and the Excel ranges created along the way are
' released in Finally blocks once the values are copied out.
Imports System.Collections.ObjectModel

''' <summary>
''' Holds the state filled by one Load call; every property has a plain setter, so callers can also
''' replace any list directly.
''' </summary>
Friend NotInheritable Class BudgetUploadSheetValues
    Implements IBudgetUploadSheetValues

#Region "Private Fields"

    ''' <summary>
    ''' The Excel host, used to search the active workbook for the sheet and to build ranges through
    ''' Intersect and Range.
    ''' </summary>
    Private _application As Interfaces.Excel.IApplication
    Private _SheetName As String
    Private _Accounts As IEnumerable(Of String)
    Private _Categories As IEnumerable(Of String)
    Private _Classes As IEnumerable(Of String)
    Private _Customers As IEnumerable(Of String)
    Private _Departments As IEnumerable(Of String)
    Private _Locations As IEnumerable(Of String)
    Private _Periods As IEnumerable(Of String)
    Private _Subsidiaries As IEnumerable(Of String)
    Private _Jobs As IEnumerable(Of String)
    Private _Items As IEnumerable(Of String)
    Private _ColumnHeaders As IEnumerable(Of String)
    Private _RowHeaders As IEnumerable(Of String)
    Private _DefinedColumnIndexes As IEnumerable(Of Integer)
    Private _DefinedRowIndexes As IEnumerable(Of Integer)
    ''' <summary>
    ''' The ignore lists hold 1-based positions counted from the start of the header range, so the
    ''' first header row or column is position 1 whatever its sheet row or column.
    ''' </summary>
    Private _IgnoreColumnIndexes As IEnumerable(Of Integer)
    Private _IgnoreRowIndexes As IEnumerable(Of Integer)
    Private _ColumnHeaderItems As IEnumerable(Of String)
    Private _RowHeaderItems As IEnumerable(Of String)
    ''' <summary>
    ''' Cell values copied from the values block; New Object(-1, -1) gives a 0 by 0 array until Load
    ''' succeeds.
    ''' </summary>
    Private _Values As Object(,)
    ''' <summary>
    ''' Custom segment values keyed by segment name; a name already present keeps its first values.
    ''' </summary>
    Private _CustomSegments As Dictionary(Of String, IEnumerable(Of String))
    Private _IsAccountCode As Boolean

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Starts every list and the dictionary empty, so readers get empty collections rather than
    ''' Nothing before Load runs or when a segment is not defined on the sheet.
    ''' </summary>
    Public Sub New(application As Interfaces.Excel.IApplication)
        Accounts = New List(Of String)
        Categories = New List(Of String)
        Classes = New List(Of String)
        Customers = New List(Of String)
        Departments = New List(Of String)
        Locations = New List(Of String)
        Periods = New List(Of String)
        Subsidiaries = New List(Of String)
        Jobs = New List(Of String)
        Items = New List(Of String)
        ColumnHeaders = New List(Of String)
        RowHeaders = New List(Of String)
        DefinedColumnIndexes = New List(Of Integer)
        DefinedRowIndexes = New List(Of Integer)
        IgnoreColumnIndexes = New List(Of Integer)
        IgnoreRowIndexes = New List(Of Integer)
        ColumnHeaderItems = New List(Of String)
        RowHeaderItems = New List(Of String)
        Values = New Object(-1, -1) {}
        CustomSegments = New Dictionary(Of String, IEnumerable(Of String))
        _application = application
    End Sub

#End Region

#Region "Public Properties"

    Public Property IsAccountCode As Boolean Implements IBudgetUploadSheetValues.IsAccountCode
        Get
            Return _IsAccountCode
        End Get
        Set(value As Boolean)
            _IsAccountCode = value
        End Set
    End Property

    Public Property Accounts As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Accounts
        Get
            Return _Accounts
        End Get
        Set
            _Accounts = Value
        End Set
    End Property

    Public Property CustomSegments As Dictionary(Of String, IEnumerable(Of String)) Implements IBudgetUploadSheetValues.CustomSegments
        Get
            Return _CustomSegments
        End Get
        Set
            _CustomSegments = Value
        End Set
    End Property

    Public Property Categories As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Categories
        Get
            Return _Categories
        End Get
        Set
            _Categories = Value
        End Set
    End Property

    Public Property Classes As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Classes
        Get
            Return _Classes
        End Get
        Set
            _Classes = Value
        End Set
    End Property

    Public Property ColumnHeaderItems As IEnumerable(Of String) Implements IBudgetUploadSheetValues.ColumnHeaderItems
        Get
            Return _ColumnHeaderItems
        End Get
        Set
            _ColumnHeaderItems = Value
        End Set
    End Property

    Public Property ColumnHeaders As IEnumerable(Of String) Implements IBudgetUploadSheetValues.ColumnHeaders
        Get
            Return _ColumnHeaders
        End Get
        Set
            _ColumnHeaders = Value
        End Set
    End Property

    Public Property Customers As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Customers
        Get
            Return _Customers
        End Get
        Set
            _Customers = Value
        End Set
    End Property

    Public Property DefinedColumnIndexes As IEnumerable(Of Integer) Implements IBudgetUploadSheetValues.DefinedColumnIndexes
        Get
            Return _DefinedColumnIndexes
        End Get
        Set
            _DefinedColumnIndexes = Value
        End Set
    End Property

    Public Property DefinedRowIndexes As IEnumerable(Of Integer) Implements IBudgetUploadSheetValues.DefinedRowIndexes
        Get
            Return _DefinedRowIndexes
        End Get
        Set
            _DefinedRowIndexes = Value
        End Set
    End Property

    Public Property Departments As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Departments
        Get
            Return _Departments
        End Get
        Set
            _Departments = Value
        End Set
    End Property

    Public Property Locations As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Locations
        Get
            Return _Locations
        End Get
        Set
            _Locations = Value
        End Set
    End Property

    Public Property IgnoreColumnIndexes As IEnumerable(Of Integer) Implements IBudgetUploadSheetValues.IgnoreColumnIndexes
        Get
            Return _IgnoreColumnIndexes
        End Get
        Set
            _IgnoreColumnIndexes = Value
        End Set
    End Property

    Public Property IgnoreRowIndexes As IEnumerable(Of Integer) Implements IBudgetUploadSheetValues.IgnoreRowIndexes
        Get
            Return _IgnoreRowIndexes
        End Get
        Set
            _IgnoreRowIndexes = Value
        End Set
    End Property

    Public Property Periods As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Periods
        Get
            Return _Periods
        End Get
        Set
            _Periods = Value
        End Set
    End Property

    Public Property Jobs As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Jobs
        Get
            Return _Jobs
        End Get
        Set
            _Jobs = Value
        End Set
    End Property

    Public Property Items As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Items
        Get
            Return _Items
        End Get
        Set
            _Items = Value
        End Set
    End Property

    Public Property RowHeaderItems As IEnumerable(Of String) Implements IBudgetUploadSheetValues.RowHeaderItems
        Get
            Return _RowHeaderItems
        End Get
        Set
            _RowHeaderItems = Value
        End Set
    End Property

    Public Property RowHeaders As IEnumerable(Of String) Implements IBudgetUploadSheetValues.RowHeaders
        Get
            Return _RowHeaders
        End Get
        Set
            _RowHeaders = Value
        End Set
    End Property

    Public Property Subsidiaries As IEnumerable(Of String) Implements IBudgetUploadSheetValues.Subsidiaries
        Get
            Return _Subsidiaries
        End Get
        Set
            _Subsidiaries = Value
        End Set
    End Property

    Public Property SheetName As String Implements IBudgetUploadSheetValues.SheetName
        Get
            Return _SheetName
        End Get
        Set(value As String)
            _SheetName = value
        End Set
    End Property

    Public Property Values As Object(,) Implements IBudgetUploadSheetValues.Values
        Get
            Return _Values
        End Get
        Set
            _Values = Value
        End Set
    End Property

    ''' <summary>
    ''' Steps run in a fixed order: settings are validated before any range is read, header ranges
    ''' are checked before the values block is located, and the block's size is compared with the
    ''' header counts before values are copied, so Values and IsAccountCode are replaced only when
    ''' every check passes. Throws ArgumentNullException for a Nothing name and ArgumentException
    ''' when no sheet in the active workbook has that name.
    ''' </summary>
    Public Sub Load(sheetName As String, excludeHiddenCells As Boolean)
        If sheetName Is Nothing Then Throw New ArgumentNullException(NameOf(sheetName))
        Dim worksheet = GetWorksheet(sheetName)
        If worksheet Is Nothing Then Throw New ArgumentException("Invalid worksheet name.")
        ' Set before validation so ThrowMissingFieldsException can name the sheet in its message.
        Me.SheetName = worksheet.Name
        Dim budgetNameManager As New BudgetImportNameManager(_application, worksheet)
        Dim budgetUploadSettings As New BudgetUploadSettings
        ' Settings are loaded first so ValidateUploadSettings can reject them before any named
        ' range is read.
        budgetNameManager.LoadBudgetUploadSheetSettings(worksheet, budgetUploadSettings)
        ValidateUploadSettings(budgetUploadSettings)
        Dim budgetRanges As New BudgetRanges
        Dim definedItems As New DefinedItemCollection
        Dim actualRange As Interfaces.Excel.IRange = Nothing
        Dim actualColumnHeadersRange As Interfaces.Excel.IRange = Nothing
        Dim actualRowHeadersRange As Interfaces.Excel.IRange = Nothing
        Try
            budgetNameManager.LoadBudgetRanges(worksheet, budgetRanges)
            ' Builds one DefinedItem per defined segment and computes each item's actual range;
            ' throws if no row header or no column header item exists.
            definedItems.Load(budgetUploadSettings, budgetRanges)
            ' Item1 is the column header range and Item2 the row header range, each taken from the
            ' last header item of that kind.
            Dim actualAxisRanges = ProcessItems(definedItems, excludeHiddenCells)
            actualColumnHeadersRange = actualAxisRanges.Item1
            actualRowHeadersRange = actualAxisRanges.Item2
            ValidateAxisRanges(actualColumnHeadersRange, actualRowHeadersRange)
            actualRange = GetValuesRange(actualColumnHeadersRange, actualRowHeadersRange)
            If actualRange Is Nothing Then ThrowMissingValuesException()
            ' The values block must have as many columns as there are column header values and as
            ' many rows as row header values; ColumnHeaders and RowHeaders were set by
            ' ProcessItems.
            If actualRange.Columns(0).Count <> ColumnHeaders.Count Then ThrowMissingValuesException()
            If actualRange.Rows(0).Count <> RowHeaders.Count Then ThrowMissingValuesException()
            ' Looks for formula cells that evaluate to an error inside the values block; the
            ' message lists their absolute addresses with a space after each comma.
            Dim errorCells = actualRange.SpecialCells(Interfaces.Excel.xlCellType.xlCellTypeFormulas, Interfaces.Excel.xlSpecialCellsValue.xlErrors)
            If errorCells IsNot Nothing Then
                Throw New InvalidOperationException($"Errors exist in the following cell range(s): {errorCells.Address(True, True).Replace(",", ", ")}")
            End If
            Values = actualRange.ToArrayValues
            IsAccountCode = budgetUploadSettings.IsAccountCode
        Finally
            definedItems.Dispose()
            If actualRange IsNot Nothing Then actualRange.Dispose()
            If actualColumnHeadersRange IsNot Nothing Then actualColumnHeadersRange.Dispose()
            If actualRowHeadersRange IsNot Nothing Then actualRowHeadersRange.Dispose()
            budgetRanges.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Walks the items in collection order, storing every item's values through SetColumnValues,
    ''' and for header items also recording the header list and the positions to skip. When several
    ''' items share a header kind, RowHeaders or ColumnHeaders and the returned range come from the
    ''' last one, while the ignore lists accumulate across all of them and the item names are kept
    ''' in order in RowHeaderItems and ColumnHeaderItems.
    ''' </summary>
    Private Function ProcessItems(definedItems As DefinedItemCollection, excludeHiddenCells As Boolean) As Tuple(Of Interfaces.Excel.IRange, Interfaces.Excel.IRange)
        Dim columnOrder As New List(Of String)
        Dim rowOrder As New List(Of String)
        Dim actualColumnHeadersRange As Interfaces.Excel.IRange = Nothing
        Dim actualRowHeadersRange As Interfaces.Excel.IRange = Nothing
        For Each item In definedItems
            SetColumnValues(item)
            If item.Detail = "Row Headers" Then
                rowOrder.Add(item.Name)
                RowHeaders = item.ActualValues
                ' Hidden rows are added only on request; Union drops duplicate indexes.
                If excludeHiddenCells Then
                    Dim rowIndexes = GetHiddenRowIndexes(item.ActualRange)
                    IgnoreRowIndexes = IgnoreRowIndexes.Union(rowIndexes).ToList
                End If
                ' Positions in the actual range that lie outside this item's own defined range are
                ' always ignored, whether hidden or not.
                Dim undefinedRowIndexes = GetUndefinedRowIndexes(item.ActualRange, item.DefinedRange)
                IgnoreRowIndexes = IgnoreRowIndexes.ToList.Union(undefinedRowIndexes).ToList
                actualRowHeadersRange = item.ActualRange
            ElseIf item.Detail = "Column Headers" Then
                columnOrder.Add(item.Name)
                ColumnHeaders = item.ActualValues
                ' Same rule as for rows: hidden columns only on request, undefined columns always.
                If excludeHiddenCells Then
                    Dim columnIndexes = GetHiddenColumnIndexes(item.ActualRange)
                    IgnoreColumnIndexes = IgnoreColumnIndexes.Union(columnIndexes).ToList
                End If
                Dim undefinedColumnIndexes = GetUndefinedColumnIndexes(item.ActualRange, item.DefinedRange)
                IgnoreColumnIndexes = IgnoreColumnIndexes.Union(undefinedColumnIndexes).ToList
                actualColumnHeadersRange = item.ActualRange
            End If
        Next
        RowHeaderItems = rowOrder
        ColumnHeaderItems = columnOrder
        Return Tuple.Create(actualColumnHeadersRange, actualRowHeadersRange)
    End Function

    Private Sub ThrowMissingValuesException()
        Throw New InvalidOperationException("Unable to find values to upload. Please ensure your budget ranges have been defined correctly.")
    End Sub

    ''' <summary>
    ''' Routes an item's values to the matching segment list by item name; any other name is treated
    ''' as a custom segment. Because the standard names are matched first, an item named like one of
    ''' them replaces that list instead of becoming a custom segment.
    ''' </summary>
    Private Sub SetColumnValues(item As DefinedItem)
        Select Case item.Name
            Case "Account"
                Accounts = item.ActualValues
            Case "Category"
                Categories = item.ActualValues
            Case "Class"
                Classes = item.ActualValues
            Case "Customer"
                Customers = item.ActualValues
            Case "Department"
                Departments = item.ActualValues
            Case "Location"
                Locations = item.ActualValues
            Case "Period"
                Periods = item.ActualValues
            Case "Subsidiary"
                Subsidiaries = item.ActualValues
            Case "Job"
                Jobs = item.ActualValues
            Case "Item"
                Items = item.ActualValues
            Case Else
                ' Duplicate custom names keep the first item's values; later ones are dropped.
                If Not CustomSegments.ContainsKey(item.Name) Then
                    CustomSegments.Add(item.Name, item.ActualValues)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Throws when either header range is missing, when the row headers do not start below the
    ''' first row of the column headers, or when they reach into or past the first column of the
    ''' column headers. Example: column headers in B1:M1 and row headers in A2:A20 pass, since row 2
    ''' is below row 1 and column A (1) is left of column B (2).
    ''' </summary>
    Private Sub ValidateAxisRanges(columnRange As Interfaces.Excel.IRange, rowRange As Interfaces.Excel.IRange)
        If columnRange Is Nothing Then
            ThrowMissingValuesException()
        End If

        If rowRange Is Nothing Then
            ThrowMissingValuesException()
        End If

        Dim rowStart = rowRange.Rows(1).Row
        Dim columnStart = columnRange.Rows(1).Row

        If rowStart <= columnStart Then
            Throw New Exception("'Row Headers' must be defined below 'Column Headers'.")
        End If

        Dim lastRowColumn = rowRange.Columns(0).Last.Column

        If columnRange.Columns(1).Column <= lastRowColumn Then
            Throw New Exception("'Row Headers' must be defined to the left of 'Column Headers' .")
        End If
    End Sub

    ''' <summary>
    ''' Stretches the column header range down to the end of the used range and the row header range
    ''' across to its end, then returns their intersection, the block below the column headers and
    ''' right of the row headers. For example, a column span of B1:M20 and a row span of A2:M20
    ''' intersect at B2:M20. Throws when a header range has no overlap with the used range; a
    ''' Nothing result is left for Load to reject.
    ''' </summary>
    Private Function GetValuesRange(columnRange As Interfaces.Excel.IRange, rowRange As Interfaces.Excel.IRange) As Interfaces.Excel.IRange
        Dim worksheet = columnRange.Worksheet

        Dim usedRng = worksheet.UsedRange
        Dim boundsColumnRng As Interfaces.Excel.IRange = Nothing
        Dim columnValueRng As Interfaces.Excel.IRange = Nothing
        Dim boundsRowRng As Interfaces.Excel.IRange = Nothing
        Dim rowValueRng As Interfaces.Excel.IRange = Nothing
        Try
            boundsColumnRng = _application.Intersect(usedRng,
                                                     columnRange.EntireColumn)

            ' No overlap between the used range and the header columns means there are no cells
            ' under the headers to read.
            If boundsColumnRng Is Nothing Then
                ThrowMissingValuesException()
            End If

            columnValueRng = _application.Range(columnRange.Cells(1, -1),
                                                boundsColumnRng.Cells(boundsColumnRng.Cells.Count, -1))
            boundsRowRng = _application.Intersect(usedRng,
                                                  rowRange.EntireRow)

            If boundsRowRng Is Nothing Then
                ThrowMissingValuesException()
            End If

            rowValueRng = _application.Range(rowRange.Cells(1, -1),
                                             boundsRowRng.Cells(boundsRowRng.Cells.Count, -1))

            Dim valuesRange = _application.Intersect(columnValueRng,
                                                     rowValueRng)

            ' The returned range is owned by the caller and is not disposed here; the Finally
            ' releases only the intermediate ranges and the used range.
            Return valuesRange
        Finally
            If rowValueRng IsNot Nothing Then rowValueRng.Dispose()
            If boundsRowRng IsNot Nothing Then boundsRowRng.Dispose()
            If columnValueRng IsNot Nothing Then columnValueRng.Dispose()
            If boundsColumnRng IsNot Nothing Then boundsColumnRng.Dispose()
            If usedRng IsNot Nothing Then usedRng.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Nothing and single-cell ranges are returned unchanged; larger ranges are replaced by the
    ''' visible cells SpecialCells finds in them.
    ''' </summary>
    Private Function ExcludeHiddenCells(rng As Interfaces.Excel.IRange) As Interfaces.Excel.IRange
        If rng IsNot Nothing AndAlso rng.Count > 1 Then
            rng = rng.SpecialCells(Interfaces.Excel.xlCellType.xlCellTypeVisible,
                                   Interfaces.Excel.xlSpecialCellsValue.xlNumbers Or
                                   Interfaces.Excel.xlSpecialCellsValue.xlTextValues Or
                                   Interfaces.Excel.xlSpecialCellsValue.xlLogical Or
                                   Interfaces.Excel.xlSpecialCellsValue.xlErrors)
        End If

        Return rng
    End Function

    ''' <summary>
    ''' Accounts and Periods are always required, Subsidiaries only when RegistryManager reports
    ''' OneWorld, and there must be at least one column header and one row header. Blank or
    ''' whitespace-only values count as missing.
    ''' </summary>
    Private Sub ValidateUploadSettings(budgetUploadSettings As IBudgetUploadSheetSettings)
        With budgetUploadSettings
            ' Check for required fields.
            If String.IsNullOrWhiteSpace(.Accounts) Or
                String.IsNullOrWhiteSpace(.Periods) Or
                (Configuration.RegistryManager.IsOneWorld AndAlso String.IsNullOrWhiteSpace(.Subsidiaries)) Then
                ThrowMissingFieldsException()
            End If

            If .TotalColumnHeaders <= 0 Or .TotalRowHeaders <= 0 Then
                ThrowMissingFieldsException()
            End If
        End With
    End Sub

    Private Sub ThrowMissingFieldsException()
        Throw New Exception($"Required fields are missing in sheet '{SheetName}'. Please return to the define budget upload settings dialog.")
    End Sub

    ''' <summary>
    ''' Scans every worksheet of the active workbook without stopping early, so if two names compare
    ''' equal the last one wins; returns Nothing when none match, which Load turns into an
    ''' ArgumentException.
    ''' </summary>
    Private Function GetWorksheet(sheetName As String) As Interfaces.Excel.IWorksheet
        Dim returnValue As Interfaces.Excel.IWorksheet = Nothing
        For Each worksheet In _application.ActiveWorkbook.Worksheets
            If worksheet.Name = sheetName Then
                returnValue = worksheet
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns positions of pieces of the actual range whose column, shifted by the actual range's
    ''' start, has no matching piece in the defined range once merged cells are expanded. Example:
    ''' actual columns D to H give offset 3 and positions 1 to 5; defined columns D, E and G give 1,
    ''' 2 and 4, so 3 and 5 are returned.
    ''' </summary>
    Private Function GetUndefinedColumnIndexes(actualRange As Interfaces.Excel.IRange, definedRange As Interfaces.Excel.IRange) As IEnumerable(Of Integer)
        Dim columnDifference = GetColumnDifference(actualRange)
        Dim hiddenCellAreas = actualRange.Ordered.Split
        Dim definedCellAreas = definedRange.Ordered.Split
        Dim mergedCellAreas = GetMergedCells(definedCellAreas)
        Dim hiddenCellsIndexes = hiddenCellAreas.Select(Function(r) r.Column - columnDifference)
        Dim mergedCellIndexes = mergedCellAreas.Select(Function(r) r.Column - columnDifference)
        Dim returnValue As IEnumerable(Of Integer)
        ' Except also removes duplicates, and ToList materialises the result before the Finally
        ' disposes the ranges that the lazy Select queries read.
        Try
            returnValue = hiddenCellsIndexes.Except(mergedCellIndexes).ToList
        Finally
            DisposeRanges(hiddenCellAreas)
            DisposeRanges(definedCellAreas)
            DisposeRanges(mergedCellAreas)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Row counterpart of GetUndefinedColumnIndexes: with actual rows 5 to 9 (offset 4) and defined
    ''' rows 5, 6 and 8, positions 3 and 5 are returned.
    ''' </summary>
    Private Function GetUndefinedRowIndexes(actualRange As Interfaces.Excel.IRange, definedRange As Interfaces.Excel.IRange) As IEnumerable(Of Integer)
        Dim rowDifference = GetRowDifference(actualRange)
        Dim hiddenCellAreas = actualRange.Ordered.Split
        Dim definedCellAreas = definedRange.Ordered.Split
        Dim mergedCellAreas = GetMergedCells(definedCellAreas)
        Dim hiddenCellsIndexes = hiddenCellAreas.Select(Function(r) r.Row - rowDifference)
        Dim mergedCellIndexes = mergedCellAreas.Select(Function(r) r.Row - rowDifference)
        Dim returnValue As IEnumerable(Of Integer)
        Try
            returnValue = hiddenCellsIndexes.Except(mergedCellIndexes).ToList
        Finally
            DisposeRanges(hiddenCellAreas)
            DisposeRanges(definedCellAreas)
            DisposeRanges(mergedCellAreas)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Disposes each range in the sequence in order; an empty sequence does nothing.
    ''' </summary>
    Private Sub DisposeRanges(ranges As IEnumerable(Of Interfaces.Excel.IRange))
        For Each r In ranges
            r.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Replaces each cell that contains merged cells with the pieces of its merge area and keeps
    ''' the others as they are, so a merged header spanning several columns or rows counts all of
    ''' them as defined.
    ''' </summary>
    Private Function GetMergedCells(cells As IEnumerable(Of Interfaces.Excel.IRange)) As IEnumerable(Of Interfaces.Excel.IRange)
        Dim returnValue As New List(Of Interfaces.Excel.IRange)
        For Each c In cells
            If c.ContainsMergedCellsX Then
                returnValue.AddRange(c.MergeArea.Split)
            Else
                returnValue.Add(c)
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Gets the row indexes of the supplied <see cref="Excel.IRange"/> which are hidden.
    ''' </summary>
    ''' <param name="target">The <see cref="Excel.IRange"/> that we will get the hidden rows from.</param>
    ''' <returns>The indexes of the hidden rows.</returns>
    Private Function GetHiddenRowIndexes(target As Interfaces.Excel.IRange) As IEnumerable(Of Integer)
        If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
        Dim increment = GetRowDifference(target)
        Dim rows = target.Ordered.Split.ToList
        Dim hiddenRowIndexes As IEnumerable(Of Integer)
        Try
            hiddenRowIndexes = rows.Where(Function(r) r.EntireRow.Hidden).Select(Function(r) r.Row - increment).ToList
        Finally
            rows.ForEach(Sub(rng)
                             DirectCast(rng, IDisposable).Dispose()
                         End Sub)
        End Try
        Return hiddenRowIndexes
    End Function

    ''' <summary>
    '''     Gets the column indexes of the supplied <see cref="Excel.IRange" /> which are hidden.
    ''' </summary>
    ''' <param name="target">The <see cref="Excel.IRange" /> that we will get the hidden columns from.</param>
    ''' <returns>The indexes of the hidden columns.</returns>
    Private Function GetHiddenColumnIndexes(target As Interfaces.Excel.IRange) As IEnumerable(Of Integer)
        If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
        Dim increment = GetColumnDifference(target)
        Dim ordered = target.Ordered
        Dim columns = ordered.Split.ToList
        Dim hiddenColumnIndexes As IEnumerable(Of Integer)
        Try
            hiddenColumnIndexes = columns.Where(Function(r) r.EntireColumn.Hidden).Select(Function(r) r.Column - increment).ToList
        Finally
            columns.ForEach(Sub(rng)
                                DirectCast(rng, IDisposable).Dispose()
                            End Sub)
        End Try
        Return hiddenColumnIndexes
    End Function

    ''' <summary>
    '''     Gets the difference required to correct the row index when the
    '''     supplied <see cref="Excel.IRange" /> doesn't start at row one.
    '''     This value will be subtracted from the row indexes when comparing
    '''     them to the other ranges that do start at row one.
    ''' </summary>
    ''' <param name="target">The range.</param>
    ''' <returns>The difference required to be subtracted from the row indexes.</returns>
    Private Function GetRowDifference(target As Interfaces.Excel.IRange) As Integer
        Return Math.Abs(target.Ordered.Rows(1).Row - 1)
    End Function

    ''' <summary>
    '''     Gets the difference required to correct the column index when the
    '''     supplied <see cref="Excel.IRange" /> doesn't start at column one.
    '''     This value will be subtracted from the column indexes when comparing
    '''     them to the other ranges that do start at column one.
    ''' </summary>
    ''' <param name="target">The range.</param>
    ''' <returns>The difference required to be subtracted from the column indexes.</returns>
    Private Function GetColumnDifference(target As Interfaces.Excel.IRange) As Integer
        Return Math.Abs(target.Ordered.Columns(1).Column - 1)
    End Function

#End Region

#Region "Private Members"

#Region "Nested Types"

    ''' <summary>
    ''' Keeps DefinedItems in insertion order, which ProcessItems relies on for the order of header
    ''' item names. Load is expected to run once: it adds the items, validates them and then sets
    ''' each item's ActualRange; disposing the collection disposes the items' ranges.
    ''' </summary>
    Private NotInheritable Class DefinedItemCollection
        Inherits Collection(Of DefinedItem)
        Implements IDisposable

        Private disposedValue As Boolean

        ''' <summary>
        ''' Filters on the exact Detail text and builds a new list on every read.
        ''' </summary>
        Public ReadOnly Property RowHeaders As IEnumerable(Of DefinedItem)
            Get
                Return Where(Function(item) item.Detail = "Row Headers").ToList
            End Get
        End Property

        Public ReadOnly Property ColumnHeaders As IEnumerable(Of DefinedItem)
            Get
                Return Where(Function(item) item.Detail = "Column Headers").ToList
            End Get
        End Property

        ''' <summary>
        ''' Account is added even when its range is Nothing; the other standard segments are added
        ''' only when their range exists, and Subsidiary also needs OneWorld. A custom segment from
        ''' the settings is added only when a range with the same name is found. Validate must run
        ''' before SetActualRanges because the combined range helpers start from the first row and
        ''' column header item.
        ''' </summary>
        Public Sub Load(budgetUploadSettings As IBudgetUploadSheetSettings, budgetRanges As IBudgetRanges)

            ' For Accounts, add the definition but the range is the entire 'Accounts' range.
            Add(New DefinedItem("Account",
                                budgetRanges.Accounts,
                                budgetUploadSettings.AccountDetail))

            ' For Categories, add the definition but the range is the entire 'Categories' range.
            If budgetRanges.Categories IsNot Nothing Then
                Add(New DefinedItem("Category",
                                    budgetRanges.Categories,
                                    budgetUploadSettings.CategoryDetail))
            End If

            ' For Classes, add the definition but the range is the entire 'Class' range.
            If budgetRanges.Classes IsNot Nothing Then
                Add(New DefinedItem("Class",
                                    budgetRanges.Classes,
                                    budgetUploadSettings.ClassDetail))
            End If

            ' For Customers, add the definition but the range is the entire 'Customer' range.
            If budgetRanges.Customers IsNot Nothing Then
                Add(New DefinedItem("Customer",
                                    budgetRanges.Customers,
                                    budgetUploadSettings.CustomerDetail))
            End If


            ' For Departments, add the definition but the range is the entire 'Department' range.
            If budgetRanges.Departments IsNot Nothing Then
                Add(New DefinedItem("Department",
                                    budgetRanges.Departments,
                                    budgetUploadSettings.DepartmentDetail))
            End If

            ' For Locations, add the definition but the range is the entire 'Location' range.
            If budgetRanges.Locations IsNot Nothing Then
                Add(New DefinedItem("Location",
                                    budgetRanges.Locations,
                                    budgetUploadSettings.LocationDetail))
            End If

            ' For Periods, add the definition but the range is the entire 'Period' range.
            If budgetRanges.Periods IsNot Nothing Then
                Add(New DefinedItem("Period",
                                    budgetRanges.Periods,
                                    budgetUploadSettings.PeriodDetail))
            End If

            ' For Subsidiaries, add the definition but the range is the entire 'Subsidiary' range.
            If budgetRanges.Subsidiaries IsNot Nothing _
                AndAlso Configuration.RegistryManager.IsOneWorld Then
                Add(New DefinedItem("Subsidiary",
                         budgetRanges.Subsidiaries,
                         budgetUploadSettings.SubsidiaryDetail))
            End If

            If budgetRanges.Jobs IsNot Nothing Then
                Add(New DefinedItem("Job",
                                    budgetRanges.Jobs,
                                    budgetUploadSettings.JobDetail))
            End If

            ' For Items, add the definition but the range is the entire 'Item' range.
            If budgetRanges.Items IsNot Nothing Then
                Add(New DefinedItem("Item",
                                    budgetRanges.Items,
                                    budgetUploadSettings.ItemDetail))
            End If

            ' Add custom segments.
            For Each customSeg In budgetUploadSettings.CustomSegments
                Dim customSegCopy = customSeg
                Dim customSegmentRange = budgetRanges.CustomSegments.FirstOrDefault(Function(c) c.Name = customSegCopy.Name)
                If customSegmentRange IsNot Nothing Then
                    Add(New DefinedItem(customSegCopy.Name, customSegmentRange.Range, customSegCopy.Detail))
                End If
            Next

            ' Validate.
            Validate()

            SetActualRanges()
        End Sub

        ''' <summary>
        ''' Header kinds are counted from Detail, so a segment whose Detail is neither header value
        ''' satisfies neither check.
        ''' </summary>
        Private Sub Validate()
            Dim errorMessage = "Invalid Budget Upload Settings. There must be at least one {0} Header."
            If RowHeaders.Count = 0 Then Throw New InvalidOperationException(String.Format(errorMessage, "Row"))
            If ColumnHeaders.Count = 0 Then Throw New InvalidOperationException(String.Format(errorMessage, "Column"))
        End Sub

        ''' <summary>
        ''' Folds every row header item's defined range into one range, starting from the first
        ''' item's range, which is combined with itself once. Needs at least one row header item,
        ''' which Validate guarantees.
        ''' </summary>
        Private Function GetRowHeadersCombinedRange() As Interfaces.Excel.IRange
            Dim rowHeaders = Me.RowHeaders
            Dim combinedRowHeadersRange = rowHeaders.First.DefinedRange
            For Each item As DefinedItem In rowHeaders
                combinedRowHeadersRange = CombineDefinedItemRange(combinedRowHeadersRange, item)
            Next
            Return combinedRowHeadersRange
        End Function

        ''' <summary>
        ''' Column counterpart of GetRowHeadersCombinedRange, with the same reliance on Validate.
        ''' </summary>
        Private Function GetColumnHeadersCombinedRange() As Interfaces.Excel.IRange
            Dim columnHeaders = Me.ColumnHeaders
            Dim combinedColumnHeadersRange = columnHeaders.First.DefinedRange
            For Each item As DefinedItem In columnHeaders
                combinedColumnHeadersRange = CombineDefinedItemRange(combinedColumnHeadersRange, item)
            Next
            Return combinedColumnHeadersRange
        End Function

        ''' <summary>
        ''' When the accumulated range has merged cells, each cell's merge area is combined in first
        ''' so merged headers are covered in full; then the item's defined range is added.
        ''' </summary>
        Private Shared Function CombineDefinedItemRange(range As Interfaces.Excel.IRange, definedItem As DefinedItem) As Interfaces.Excel.IRange
            If range.ContainsMergedCellsX Then
                For Each c In range
                    range = range.Combine(c.MergeArea)
                Next
            End If
            range = range.Combine(definedItem.DefinedRange)
            Return range
        End Function

        ''' <summary>
        ''' Items with no Detail keep their defined range. A row header item's actual range is the
        ''' part of all row headers lying in the item's columns, and a column header item's is the
        ''' part of all column headers lying in its rows; cells in it that are outside the item's
        ''' own defined range are later skipped through GetUndefinedRowIndexes and
        ''' GetUndefinedColumnIndexes. Items with any other Detail keep ActualRange Nothing and
        ''' report no ActualValues.
        ''' </summary>
        Private Sub SetActualRanges()
            Dim allRowHeadersRange = GetRowHeadersCombinedRange()
            Dim allColumnHeadersRange = GetColumnHeadersCombinedRange()
            For Each item As DefinedItem In Me
                If String.IsNullOrWhiteSpace(item.Detail) Then
                    item.ActualRange = item.DefinedRange
                ElseIf item.Detail = "Row Headers" Then
                    item.ActualRange = allRowHeadersRange.Application.Intersect(allRowHeadersRange, item.DefinedRange.EntireColumn)
                ElseIf item.Detail = "Column Headers" Then
                    item.ActualRange = allColumnHeadersRange.Application.Intersect(allColumnHeadersRange, item.DefinedRange.EntireRow)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Disposes the items only when called from Dispose(); the flag is set either way, so later
        ''' calls do nothing.
        ''' </summary>
        Protected Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    For Each item As DefinedItem In Me
                        item?.Dispose()
                    Next
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a segment name and Detail with the range the user defined and the range actually read,
    ''' caching the cell texts of each on first access.
    ''' </summary>
    Private NotInheritable Class DefinedItem
        Implements IDisposable

#Region "Private Fields"

        Private _definedValues As IEnumerable(Of String)
        Private _actualValues As IEnumerable(Of String)

        Private _ActualRange As Interfaces.Excel.IRange
        Private _DefinedRange As Interfaces.Excel.IRange
        Private _Detail As String
        Private _Name As String
        Private _actualSplitRange As Interfaces.Excel.IRange
        Private _actualOrderedRange As Interfaces.Excel.IRange

#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' A Nothing range is stored as Nothing, which later makes DefinedValues empty.
        ''' </summary>
        Public Sub New(name As String, definedRange As Interfaces.Excel.IRange, detail As String)
            Me.Name = name
            ' If we have defined the row or column range to include hidden cells in Excel for some reason,
            ' we must account for that here by ensuring that the upload only uses 'visible' cells within the
            ' actual Excel visible used range.
            If definedRange IsNot Nothing Then
                definedRange = definedRange.WithinUsedRange
            End If
            Me.DefinedRange = definedRange
            Me.Detail = detail
        End Sub

#End Region

#Region "Friend Properties"

        Property ActualRange As Interfaces.Excel.IRange
            Get
                Return _ActualRange
            End Get
            Set
                _ActualRange = Value
            End Set
        End Property

        Property DefinedRange As Interfaces.Excel.IRange
            Get
                Return _DefinedRange
            End Get
            Set
                _DefinedRange = Value
            End Set
        End Property

        Property Detail As String
            Get
                Return _Detail
            End Get
            Set
                _Detail = Value
            End Set
        End Property

        Property Name As String
            Get
                Return _Name
            End Get
            Set
                _Name = Value
            End Set
        End Property

#End Region

#Region "Private Properties"

        Private ReadOnly Property ActualSplitRange As Interfaces.Excel.IRange
            Get
                If _actualSplitRange Is Nothing Then
                    _actualSplitRange = DirectCast(ActualOrderedRange.Split, Interfaces.Excel.IRange)
                End If
                Return _actualSplitRange
            End Get
        End Property

        ''' <summary>
        ''' Computed on first read and cached; a later change to ActualRange does not reset it.
        ''' </summary>
        Private ReadOnly Property ActualOrderedRange As Interfaces.Excel.IRange
            Get
                If _actualOrderedRange Is Nothing Then
                    _actualOrderedRange = ActualRange.Ordered
                End If
                Return _actualOrderedRange
            End Get
        End Property

#End Region

#Region "Friend Properties"

        Public ReadOnly Property DefinedValues As IEnumerable(Of String)
            Get
                If _definedValues Is Nothing Then
                    _definedValues = GetAllStringValues(DefinedRange)
                End If
                Return _definedValues
            End Get
        End Property

        ''' <summary>
        ''' Empty whenever ActualRange is Nothing; otherwise read once and cached, so the texts
        ''' reflect the sheet at first access.
        ''' </summary>
        Public ReadOnly Property ActualValues As IEnumerable(Of String)
            Get
                If ActualRange Is Nothing Then Return New List(Of String)
                If _actualValues Is Nothing Then
                    _actualValues = GetAllStringValues(ActualRange)
                End If
                Return _actualValues
            End Get
        End Property

        ''' <summary>
        ''' Returns one entry per piece of the ordered, split range, using the displayed Text of the
        ''' first cell of the piece's merge area, so every cell of a merged header yields the merged
        ''' value. Blank texts become Nothing rather than being dropped, which keeps each entry at
        ''' the same position as its piece.
        ''' </summary>
        Private Function GetAllStringValues(target As Interfaces.Excel.IRange) As IEnumerable(Of String)
            Dim returnValue As New List(Of String)
            If target Is Nothing Then
                Return returnValue
            End If
            ' If we have defined the row or column range to include hidden cells in Excel for some reason,
            ' we must account for that here by ensuring that the upload only uses 'visible' cells within the
            ' actual Excel visible used range.
            target = target.WithinUsedRange
            Dim allAreas = target.Ordered.Split.ToList
            returnValue = allAreas.Select(Function(r)
                                              Using mergeArea = r.MergeArea
                                                  Using cells = mergeArea.Cells
                                                      Using c = cells.First
                                                          If Not String.IsNullOrWhiteSpace(c.Text) Then
                                                              Return c.Text
                                                          End If
                                                      End Using
                                                  End Using
                                              End Using
                                              ' Reached only when the text is blank or whitespace.
                                              Return Nothing
                                          End Function).ToList
            ' Pieces are disposed only after ToList has copied their texts.
            allAreas.ForEach(Sub(rng)
                                 DirectCast(rng, IDisposable).Dispose()
                             End Sub)
            Return returnValue
        End Function

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Reads the address of both ranges, so both must be set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"Actual Range: {ActualRange.Address(True, True)}, Defined Range: {DefinedRange.Address(True, True)}"
        End Function

#End Region

#Region "IDisposable Implementation"

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Releases the actual range before the defined range; for items with no Detail both hold
        ''' the same range object.
        ''' </summary>
        Protected Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                DisposeRange(ActualRange)
                DisposeRange(DefinedRange)
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' A Nothing range is skipped.
        ''' </summary>
        Private Sub DisposeRange(range As Interfaces.Excel.IRange)
            If range IsNot Nothing Then range.Dispose()
            range = Nothing
        End Sub

#End Region

    End Class

#End Region

#End Region

End Class
