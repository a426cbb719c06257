Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public NotInheritable Class DataList
        Inherits DataListBase

        Private _distinctRun As Boolean = False
        Private _autoFilter As Boolean = False

        Public Sub New(startingCell As IRange, list As List, objectType As XDIFObjectType)
            MyBase.New(startingCell, list, objectType)
        End Sub

        Public Sub New(uniqueId As String, application As IApplication)
            MyBase.New(uniqueId, application)
        End Sub

        Public Sub New(uniqueId As String, application As IApplication, fixDestinationRange As Boolean)
            MyBase.New(uniqueId, application, fixDestinationRange)
        End Sub

        Public Property AutoFilter As Boolean
            Get
                Return _autoFilter
            End Get
            Friend Set(value As Boolean)
                _autoFilter = value
            End Set
        End Property

        Public Overrides ReadOnly Property ExecutionResult As Data.DataTable
            Get
                Dim dt As Data.DataTable = MyBase.ExecutionResult

                ' Client-side distinct runs once per instance. ToTable(True) with no column names
                ' removes rows that are duplicates across every column. The result replaces the
                ' cached table, so later reads return the reduced rows and are not filtered again.
                If dt IsNot Nothing AndAlso _distinctRun = False AndAlso List.ClientDistinct Then
                    Dim distinctValues As Data.DataTable = dt.DefaultView.ToTable(True)
                    _executionResult = distinctValues
                    dt = distinctValues
                    _distinctRun = True
                End If

                Return dt
            End Get
        End Property

        Public Overrides ReadOnly Property NumRowsDifference As Integer
            Get
                If ExecutionResult Is Nothing Then
                    ' Returning Nothing from an Integer property yields 0, so a missing result
                    ' reads as no size change.
                    Return Nothing
                End If

                Dim changed As Integer

                Select Case ObjectType
                    Case XDIFObjectType.HeaderColumnList
                        ' An empty result still occupies one line for the placeholder message,
                        ' hence the minimum of 1. For example, 0 result rows against a destination
                        ' 3 columns wide gives 1 - 3 = -2, and 5 rows against 3 columns gives +2.
                        changed = Math.Max(ExecutionResult.Rows.Count, 1) - DestinationRange.ColumnCount
                    Case XDIFObjectType.HeaderRowList
                        changed = Math.Max(ExecutionResult.Rows.Count, 1) - DestinationRange.RowCount
                End Select

                Return changed
            End Get
        End Property

        Private _rangeData As Data.DataTable
        Public Property RangeData As Data.DataTable
            Get
                If _rangeData Is Nothing Then
                    ' The sheet contents are read once and cached. UpdateList resets the cache so
                    ' the next read reflects cells moved by other lists.
                    _rangeData = RangeHelpers.CreateDataTableFromRange(DestinationRange, False, ObjectType = XDIFObjectType.HeaderColumnList, True)
                    RangeHelpers.FillDataTableFromRange(_rangeData, DestinationRange, False, ObjectType = XDIFObjectType.HeaderColumnList)
                End If

                Return _rangeData
            End Get
            Private Set(value As Data.DataTable)
                _rangeData = value
            End Set
        End Property

        Public Overrides ReadOnly Property AllowQueryEditing As Boolean
            Get
                Dim allowEditing As Boolean = False

                If MyBase.AllowQueryEditing = True Then
                    If IsNew Then
                        'new list
                        allowEditing = True
                    ElseIf DestinationRange.ToArrayFormulas.Cast(Of String).All(AddressOf RangeHelpers.IsFormulaListItem) Then
                        'formulas list
                        allowEditing = True
                    Else
                        Dim emptyRowIndexes As IEnumerable(Of Integer) = RangeData.GetEmptyRowIndexes(Integer.MaxValue)
                        ' Editing is allowed when there are fewer empty rows than the limit, or
                        ' when every row is empty. The limit is 2 with headers and 1 without.
                        allowEditing = emptyRowIndexes.HasAtLeast(If(HadHeaders, 2, 1)) = False OrElse emptyRowIndexes.Count() = RangeData.Rows.Count
                    End If
                End If

                Return allowEditing
            End Get
        End Property

        Private _updateGroups As Boolean?

        Private ReadOnly Property UpdateGroups As Boolean
            Get
                ' Grouping is checked once and cached. For column lists the check spans from the
                ' list to the last used column; for row lists it spans to the last used row.
                If _updateGroups.HasValue = False Then
                    Dim hasGroupsRange As IRange = Nothing

                    Select Case ObjectType
                        Case XDIFObjectType.HeaderColumnList
                            hasGroupsRange = Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst, Worksheet.UsedRange.ColumnLast)
                        Case XDIFObjectType.HeaderRowList
                            hasGroupsRange = Worksheet.Range(DestinationRange.RowFirst, Worksheet.UsedRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)
                    End Select

                    If hasGroupsRange IsNot Nothing Then
                        _updateGroups = hasGroupsRange.HasGroups(ObjectType)
                    End If
                End If

                Return _updateGroups.Value
            End Get
        End Property

        Public Overrides Function Build() As IRange
            BuildStartedAt = Now()

            If ObjectType = XDIFObjectType.NotSet Then
                Throw New InvalidOperationException("List type not set.")
            End If

            ' With no result, no events are raised and DestinationRange is left unchanged.
            If ExecutionResult Is Nothing Then Return Nothing

            Dim range As IRange = Nothing
            Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()
            ' Handlers may cancel the update. In that case range stays Nothing and
            ' DestinationRange is cleared below.
            OnUpdating(cancelEventArgs)

            If cancelEventArgs.Cancel = False Then
                Try
                    If IsNew Then
                        range = InsertList()
                    Else
                        range = UpdateList()
                    End If
                Finally
                    ' OnUpdated is raised even when inserting or updating throws.
                    OnUpdated(EventArgs.Empty)
                End Try
            End If

            DestinationRange = range
            Return range
        End Function

        Friend Overloads Function FillRange(includeColumnHeaders As Boolean) As Boolean
            If SelectedItems Is Nothing Then
                Throw New InvalidOperationException("You cannot insert this list as no columns have been selected.")
            End If

            Return RangeHelpers.InsertDataTableIntoRange(DestinationRange, GetDataTableToInsert(), includeColumnHeaders, ObjectType = XDIFObjectType.HeaderColumnList, Nothing)
        End Function

        Public Overrides Sub ApplyStyle()
            '' no style to apply
        End Sub

        Public Overrides Function Delete(worksheet As IWorksheet, Optional clearData As Boolean = True) As Boolean
            Dim worksheetApplication As IApplication = worksheet.Application
            Dim stateManager As New ExcelStateManager()

            Try
                ' Calculation and screen state are switched to manual for the whole removal and
                ' restored in the outer Finally.
                stateManager.SetToManual()
                RemoveAssociatedListObjects()

                Try
                    'only get the excel value for if to show the column header if we are actually going to set a value
                    InsertColumnHeaders = NameManager.GetShowColumnHeaders(UniqueId, worksheetApplication)

                    'only set warnings when called as if from client, do not set warnings if called from RS.BuildDocument
                    If clearData Then
                        Clear()
                    Else
                        ' Keeping the data replaces formulas with their values and number formats
                        ' in place. Clearing CutCopyMode then ends the copy.
                        DestinationRange.Copy(Nothing)
                        DestinationRange.PasteSpecial(xlPasteType.xlPasteValuesAndNumberFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                        worksheetApplication.CutCopyMode = False
                    End If

                    If RefreshErrorsoccurred Then
                        Dim msg As String = String.Format("An error occurred removing the {0} '{1}' - {2} ", XDIFObject.GetTypeDescription(), XDIFObject.Description, "could not clear the value for at least one cell. ")

                        'don't want to hold up processing for message errors.
                        InsightMsgBox.Show(msg)
                    End If
                Finally
                    ' Names are removed even when clearing cells fails.
                    NameManager.DeleteObjectNames(UniqueId, Application)
                End Try
            Finally
                stateManager.RestoreState()
                stateManager.Dispose()
            End Try

            Return True
        End Function

        Friend Sub DefaultSortAndSelectItems()
            'set the select items in the selected items collection
            If Connection IsNot Nothing AndAlso Connection.DataProvider.SupportsQueryBuilder AndAlso XDIFObject.IsQueryEditPossible Then
                Dim commandText As String = QueryExecuter.ResolveQueryText(Connection.DataProvider, XDIFObject.ResultQueryText, ParameterCollection.CreateRuntimeParameters(XDIFObject, Connection, Arguments))

                ' Select items are read from the query text only when the collection is empty, and
                ' kept in query order.
                If SelectedItems.Any = False Then
                    'first get all the select items, these must be returned in the order they are in the query
                    SelectedItems.AddRange(Connection.GetDBModel().GetSelectItemsFromCommandText(commandText))
                End If

                UpdateSelectItemRanges(False)
            End If
        End Sub

        Public Overrides Sub SetProperties(values As ArgumentsDialogValues)
            If values Is Nothing Then Throw New ArgumentNullException("values")

            MyBase.SetProperties(values)
            ' The filter option is copied after the base properties are set.
            _autoFilter = values.Options.ApplyExcelFilter
        End Sub

        Public Sub FixDestinationRange(range As IRange)
            ' If the new range does not overlap, the destination is rebuilt from the new range's
            ' first cell to the old destination's last cell.
            Dim intersection As IRange = ExcelProviders.Application.Intersect(range, DestinationRange)
            If intersection Is Nothing Then
                DestinationRange = range.Worksheet.Range(range.Cells(1), DestinationRange.Cells(DestinationRange.Cells.Count))
            End If
        End Sub

        Private Sub SetFormats(target As IRange, hasHeader As Boolean)
            If AutoFormat = False Then
                ' Callers must check AutoFormat before calling; this throws rather than skipping.
                Throw New InsightException("Formats should not be set if the AutoFormat option has been turned off.")
            End If

            SetBodyFormats(target, hasHeader)

            If hasHeader Then
                SetHeaderFormats(target)
            End If
        End Sub

        Private Sub SetHeaderFormats(target As IRange)
            Dim PropertyCount As Integer = ResultColumns.Count

            For i = 1 To PropertyCount
                Dim item As SelectItem = ResultColumns(i - 1)
                If item.IsSkipped Then
                    Continue For
                End If

                Dim itemColumn As DBColumn = item.Column
                Dim halign As HorizontalAlign = itemColumn.HorizontalAlign

                If halign = HorizontalAlign.Default Then
                    ' When no alignment is set, date headers in row lists default to right
                    ' alignment and all other headers to left.
                    If ObjectType = XDIFObjectType.HeaderRowList AndAlso _
                            New DataType() {DataType.DateType, DataType.DateTimeType}.Contains(itemColumn.DataType) Then
                        halign = HorizontalAlign.Right
                    Else
                        halign = HorizontalAlign.Left
                    End If
                End If

                ' Header cells run down the first column for column lists and across the first row
                ' for row lists. i counts skipped items too, so each cell stays aligned with its
                ' result column.
                Dim range As IRange = If(ObjectType = XDIFObjectType.HeaderColumnList, target.Cells(i, 1), target.Cells(1, i))

                ''ignore errors if we let them through it could just mean that the formats haven't been applied
                Try
                    range.Font.Bold = True

                    Select Case ObjectType
                        Case XDIFObjectType.HeaderColumnList
                            range.HorizontalAlignment = DataObject.GetXLHorizontalAlignment(halign)
                            range.VerticalAlignment = DataObject.GetXLVerticalAlignment(itemColumn.VerticalAlign)
                            'include borders bound to the cells
                            range.Borders(XlBordersIndex.xlEdgeRight).LineStyle = XlLineStyle.xlContinuous

                        Case XDIFObjectType.HeaderRowList
                            range.HorizontalAlignment = DataObject.GetXLHorizontalAlignment(halign)
                            range.VerticalAlignment = DataObject.GetXLVerticalAlignment(itemColumn.VerticalAlign)
                            'include borders bound to the cells
                            range.Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlContinuous
                    End Select
                Catch
                    ' Formatting errors are ignored only on a protected sheet; on any other sheet
                    ' they are rethrown.
                    If range.Worksheet.ProtectContents Then
                        'expected
                    Else
                        Throw
                    End If
                End Try

                ExcelStateManager.Sleep()
            Next
        End Sub

        Private Sub SetBodyFormats(target As IRange, hasHeader As Boolean)
            Dim [continue] As Boolean = True
            Dim skipped As Integer = 0

            If SelectedItems Is Nothing OrElse SelectedItems.Any = False Then
                '' no columns were set to 'include'
                Return
            End If

            ' i advances for skipped items too, so each remaining item keeps its own sheet column.
            For i = 0 To SelectedItems.Count - 1
                'as selected items is up to date at this point the ColumnValue has already been set
                Dim item As SelectItem = SelectedItems(i)
                If item.IsSkipped Then
                    'skip excel column to maintain origanal select item reference
                    skipped += 1
                    Continue For
                End If

                Dim rangeObject As IRange
                If ObjectType = XDIFObjectType.HeaderColumnList Then
                    If hasHeader Then
                        rangeObject = target.Worksheet.Range(target.Rows(i + 1).RowFirst, target.Rows(i + 1).RowLast, target.Rows(i + 1).ColumnFirst + 1, target.Rows(i + 1).ColumnLast)
                    Else
                        rangeObject = target.Rows(i + 1)
                    End If
                Else
                    If hasHeader Then
                        ' With headers, the body range starts one row below the header.
                        rangeObject = target.Worksheet.Range(target.Columns(i + 1).RowFirst + 1, target.Columns(i + 1).RowLast, target.Columns(i + 1).ColumnFirst, target.Columns(i + 1).ColumnLast)
                    Else
                        rangeObject = target.Columns(i + 1)
                    End If
                End If

                ' Once any format fails, the next item ends the loop, so formatting stops after
                ' the first failure.
                If [continue] Then
                    Dim itemColumn As DBColumn = item.Column

                    If itemColumn IsNot Nothing Then
                        If Not String.IsNullOrWhiteSpace(itemColumn.FormatString) Then
                            ' Date data types are overriden in the query code to always return an ISO formatted date time string to 
                            ' avioid formatting errors when different data types are returned for the same column. These errors 
                            ' occurr when a database data type is bit and the default property type of DateTime is set by the query code.
                            If itemColumn.DataType <> DataType.DateType Then
                                [continue] = rangeObject.TrySetNumberFormatX(itemColumn.FormatString)
                            End If
                        End If

                        If [continue] Then
                            [continue] = rangeObject.TrySetHorizontalAlignmentX(itemColumn)
                        End If

                        If [continue] Then
                            [continue] = rangeObject.TrySetVerticalAlignmentX(itemColumn)
                        End If
                    End If
                Else
                    'best effort, try for the first property only
                    Exit For
                End If

                ExcelStateManager.Sleep()
            Next
        End Sub

        Private Function InsertList() As IRange
            ' Shared workbooks are rejected before any cells are touched.
            If DestinationRange.Worksheet.Parent.MultiUserEditing Then
                Throw New InsightException($"This workbook is currently shared. '{List.DisplayName}' cannot be updated.")
            End If

            DestinationRange = CreateShape(StartingCell)

            ' The placeholder is written before the values, so an empty result still shows the
            ' empty text.
            Dim placeholder As Boolean = DataObject.CreateListPlaceholder(DestinationRange, List.ShowEmptyText)
            Dim newvalues As Data.DataTable = GetDataTableToInsert()

            If AutoFormat Then
                SetFormats(DestinationRange, InsertColumnHeaders)
            End If

            Dim valuesSet As Boolean = RangeHelpers.InsertDataTableIntoRange(DestinationRange, newvalues, InsertColumnHeaders, ObjectType = XDIFObjectType.HeaderColumnList, Nothing)

            ' Writing no cell, with no placeholder either, is fatal. Any other failure only sets
            ' RefreshErrorsoccurred.
            If placeholder = False And valuesSet = False Then
                Dim msg As String = "Could not set the value of any cells."
                If DestinationRange.Worksheet.ProtectContents Then
                    msg += " The cells may be locked."
                End If

                Throw New InsightException(msg)
            ElseIf (placeholder = False) Or (ExecutionResult.Rows.Count > 0 And valuesSet = False) Then
                RefreshErrorsoccurred = True
            End If

            If AutoFilter Then
                ' A sheet holds only one AutoFilter, so any existing one is removed before
                ' filtering this list.
                If DestinationRange.Worksheet.AutoFilterMode = True Then
                    DestinationRange.Worksheet.AutoFilterMode = False
                End If
                DestinationRange.AutoFilter()
            End If

            ResizeColumns()

            Return DestinationRange
        End Function

        Public Sub ClearOrRemoveFilteringIfRequired()
            If HasFiltering() Then
                ' The filter is removed entirely when filtering is off or a column list changed
                ' size. Otherwise it is kept and all rows are shown, so hidden rows are not missed
                ' by the refresh.
                If (AutoFilter = False) OrElse (ObjectType = XDIFObjectType.HeaderColumnList AndAlso NumRowsDifference <> 0) Then
                    DestinationRange.Worksheet.AutoFilterMode = False
                Else
                    If DestinationRange.Worksheet.FilterMode = True Then
                        DestinationRange.Worksheet.ShowAllData()
                    End If
                End If
            End If
        End Sub

        Private Function IsSuppressionRangeAdjacent() As Boolean
            Dim suppressRange As IRange = NameManager.GetZeroSuppresion(Worksheet)

            If suppressRange IsNot Nothing Then
                ' some times we get Excel changing the string when doing this comparison, 
                ' so to be sure we are actually dealing with a different range we could avoid calling the function before executing the logic        
                Dim suppressRangeAddress As String = suppressRange.Address(True, True)

                ' Identical addresses count as adjacent. A different suppression range must
                ' intersect the destination region and border the list on the row or column plane
                ' that matches the list type.
                If suppressRangeAddress.Equals(DestinationRange.Address(True, True)) = False Then
                    If suppressRange.Intersects(DestinationRegion) Then
                        Return suppressRange.IsAdjacentTo(DestinationRange, If(ObjectType = XDIFObjectType.HeaderRowList, Plane.Row, Plane.Column))
                    Else
                        ' doesn't intersect with the destination region 
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        Private Function UpdateList() As IRange
            Dim stateManager As New ExcelStateManager(Application)

            Try
                If DestinationRange.Worksheet.Parent.MultiUserEditing Then
                    Throw New InsightException(String.Format("This workbook is currently shared. The list cannot be updated.", List.DisplayName))
                End If

                ' Lists formatted as tables are rejected before anything is changed.
                If DestinationRange.ListObject IsNot Nothing Then
                    Throw New InsightException("Cannot update list as it is formatted as a table. Remove table formatting to update this list.")
                End If

                ' With grouping on, an adjacent list or pivot table could be merged into the same
                ' group, so the update is refused.
                If UpdateGroups Then
                    'check there are no other lists or pivot tables adjacent to this list as grouping is on and they may get merged
                    Using names As New NameInfoEnumerator(Worksheet)
                        For Each name As IName In DestinationRangeHelpers.GetDestinationRangeNames(Worksheet)
                            If Not UniqueId.Equals(NameManager.GetUniqueIdFromName(name)) AndAlso name.RefersToRange.IsAdjacentTo(DestinationRange, ObjectType) Then
                                Throw New InsightException("You cannot update a list that is adjacent to another list or pivot table when grouping is turned on for the worksheet. To continue, either remove the grouping in this worksheet or move the adjacent lists or pivot tables.")
                            End If
                        Next
                    End Using
                End If

                Dim originalInitialColumnCount, changedRowCount As Integer

                Dim regionStartCell As IRange
                ' When adjacent lists have moved, the start range is widened by that many cells
                ' along the list axis, so the region search covers both the old and new positions.
                If AdjacentListMoves > 0 Then
                    If ObjectType = XDIFObjectType.HeaderColumnList Then
                        regionStartCell = Application.Union(DestinationRange, DestinationRange.Offset(AdjacentListMoves, 0))
                    Else
                        regionStartCell = Application.Union(DestinationRange, DestinationRange.Offset(0, AdjacentListMoves))
                    End If
                Else
                    regionStartCell = DestinationRange
                End If

                DestinationRegion = regionStartCell.CurrentRegionX(ObjectType, AboveLeftCells, BelowRightCells, InsertColumnHeaders, New xlDirection() _
                                                                {xlDirection.xlDown, xlDirection.xlToLeft, xlDirection.xlToRight, xlDirection.xlUp}, False)

                Select Case ObjectType
                    Case XDIFObjectType.HeaderColumnList
                        ' This records the list's extent along its axis before resizing. It is
                        ' used later for the merge threshold and the suppression resize.
                        originalInitialColumnCount = DestinationRange.ColumnCount
                    Case XDIFObjectType.HeaderRowList
                        originalInitialColumnCount = DestinationRange.RowCount
                End Select

                ' Validation happens before anything on the sheet changes, so an unwritable
                ' destination fails early.
                ValidateDestination(False)

                'work out if the suppression range is adjacent to the orignal destination range
                Dim suppressionRangeAdjacent As Boolean = IsSuppressionRangeAdjacent()
                'If the suppression range is adjacent clear the suppression settings
                If suppressionRangeAdjacent Then
                    If NameManager.GetSuppressPressed(Worksheet) Then
                        SuppressionHelpers.Unsuppress(NameManager.GetResolvedZeroSuppresion(Worksheet))
                    End If
                End If

                Dim mode As UpdateMode

                'Update the list
                If Worksheet.ProtectContents Then
                    mode = UpdateMode.Overwrite
                Else
                    mode = UpdateMode.ShiftUpDownLeftRight
                End If

                Dim changedSelectItems As List(Of Integer) = GetChangedSelectItemIndexes()(True).ToList()
                ' The merge path needs cells that can be shifted, more than two items along the
                ' list axis, no table on the destination rows, and a sort that requires existing
                ' client data to move. Otherwise the range is cleared and refilled.
                Dim sortThenInsertViaDataTable As Boolean = mode = UpdateMode.ShiftUpDownLeftRight AndAlso originalInitialColumnCount > 2 AndAlso DestinationRange.EntireRow.ListObject Is Nothing AndAlso UseDataTableMerge()

                MemoryHelpers.CollectGarbage()

                Dim rangeToWorkWith As IRange

                'get the list range that we will work with for the changes
                Select Case ObjectType
                    Case XDIFObjectType.HeaderColumnList
                        rangeToWorkWith = ExcelProviders.Application.Intersect(DestinationRange.EntireColumn, DestinationRegion)
                    Case XDIFObjectType.HeaderRowList
                        rangeToWorkWith = ExcelProviders.Application.Intersect(DestinationRange.EntireRow, DestinationRegion)
                    Case Else
                        Throw New NotSupportedException("List type not supported")
                End Select

                Dim visibleSelectItemCollection As New SelectItemCollection(SelectedItems.GetVisibleSelectItems())

                'get a count of the selected columns that are going to be inserted into the worksheet
                Dim columnCount As Integer = If(visibleSelectItemCollection.Any, visibleSelectItemCollection.Count, ExecutionResult.Columns.Count)
                Dim placeholder As Boolean

                'resize the range and get a change count, 0 bodyoffset
                changedRowCount = ResizeRange(rangeToWorkWith, ExecutionResult, InsertColumnHeaders, False, ObjectType, mode, columnCount, 0, sortThenInsertViaDataTable)

                ' The merge path writes into shifted cells itself, so the range is not cleared and
                ' no placeholder is needed.
                If sortThenInsertViaDataTable Then
                    'placeholder is not needed in this code path
                    placeholder = True
                Else
                    ClearCells(DestinationRange, False)

                    placeholder = DataObject.CreateListPlaceholder(DestinationRange, List.ShowEmptyText)
                End If

                ' Create intersection of previous region with destination range and clear it.
                ' This gets around issue where removing columns deletes descriptors from the workbook names collection, 
                ' which were not tracked as they did not start within the destination range, even though they extended outside...
                For Each originalSelectItem In SelectedItems
                    If originalSelectItem.Range IsNot Nothing Then
                        If originalSelectItem.Range.IsAlignedWith(DestinationRange, If(ObjectType = XDIFObjectType.HeaderRowList, Plane.Row, Plane.Column)) = False Then

                            Dim newRange As IRange = originalSelectItem.Range.Subtract(DestinationRange)

                            If newRange IsNot Nothing Then
                                ClearCells(newRange)
                            End If
                        End If
                    End If
                Next

                'Clear cache for RangeData object - This will ensure the basis for comparison is correct for a range where preceeding lists have been refreshed
                'e.g. DestinationRegion of list created adjacent to use-ended list will be escteneded to include the data of use-ended list.
                RangeData = Nothing

                Dim valuesSet As Boolean

                If sortThenInsertViaDataTable Then
                    'merge changes to excel range from the client list
                    Dim columnAliases As IEnumerable(Of String) = Nothing
                    If InsertColumnHeaders Then
                        columnAliases = visibleSelectItemCollection.GetColumnAliases()
                    End If

                    Dim firstSet As New SortedSet(Of Integer)
                    Dim secondSet As New SortedSet(Of Integer)
                    Dim thirdSet As New SortedSet(Of Integer)

                    ' The three sets are filled by the merge and passed unchanged to
                    ' UpdateRangeWithDataTable.
                    Dim mergedDataTable As Data.DataTable = RangeHelpers.MergeRangeWithDataTable(DestinationRange, DestinationRegion, GetDataTableToInsert(),
                                                                                            ObjectType, VisibleSortColumnIndexes, PrimarySortOrder, InsertColumnHeaders,
                                                                                            columnAliases,
                                                                                            firstSet,
                                                                                            secondSet,
                                                                                            thirdSet,
                                                                                            HadHeaders,
                                                                                            If(changedSelectItems.Any, changedSelectItems.First, OriginalSelectItems.GetVisibleSelectItems.Count))

                    ' A Nothing merge result means no change. valuesSet stays False, but
                    ' placeholder is True on this path, so no error is raised.
                    If mergedDataTable Is Nothing Then
                        'there hasn't been any change, therefore there is nothing to update
                        valuesSet = False
                    Else
                        'determine the format of the header and body and set the format
                        If AutoFormat Then
                            SetFormats(DestinationRange, InsertColumnHeaders)
                        End If

                        valuesSet = RangeHelpers.UpdateRangeWithDataTable(DestinationRange, DestinationRegion, mergedDataTable, ObjectType, InsertColumnHeaders, UpdateGroups, firstSet, secondSet, thirdSet)
                    End If

                    If InsertColumnHeaders And HadHeaders = False Then
                        'format the body of the list inlcuding the headers
                        SetBodyFormats(DestinationRange, True)
                    End If

                    ' Column widths are refreshed only for row lists and only for changed items.
                    If changedSelectItems.Any AndAlso ObjectType <> XDIFObjectType.HeaderColumnList Then
                        ResizeColumns(changedSelectItems)
                    End If
                Else
                    'determine the format of the header and body and set the format
                    If AutoFormat Then
                        SetFormats(DestinationRange, InsertColumnHeaders)
                    End If

                    valuesSet = FillRange(InsertColumnHeaders)
                End If

                ' A failure to write any cell, with no placeholder either, is fatal. A partial
                ' failure only sets RefreshErrorsoccurred.
                If placeholder = False And valuesSet = False Then
                    Dim msg As String = "Could not set the value of any cells."

                    If DestinationRange.Worksheet.ProtectContents Then
                        msg += " The cells may be locked."
                    End If

                    Throw New InsightException(msg)
                ElseIf (placeholder = False) Or (ExecutionResult.Rows.Count > 0 And valuesSet = False) Then
                    RefreshErrorsoccurred = True
                End If

                ' The zero-suppression name is resized to the list only when the list did not
                ' shrink, the suppression range is adjacent, and the list was one cell deep along
                ' its axis before the update.
                If changedRowCount >= 0 AndAlso IsSuppressionRangeAdjacent() AndAlso originalInitialColumnCount = 1 Then
                    SetSuppressionRangeToListSize()
                End If

                If sortThenInsertViaDataTable = False Then
                    ' Formulas beside the list are copied into its new rows only when rows were
                    ' added or a refresh flag is set. This is skipped when chosen columns are
                    ' being reset or when both neighbour counts are -1. The offset skips the
                    ' header row when headers are shown.
                    If changedRowCount > 0 OrElse RefreshMode <> ListRefreshFlags.None Then
                        If RefreshMode.HasFlag(ListRefreshFlags.ResetChoosenColumns) = False Then
                            If (BelowRightCells <> -1) OrElse (AboveLeftCells <> -1) Then
                                Dim offset As Integer = 1

                                If InsertColumnHeaders Then
                                    offset = 2
                                End If

                                DataObject.CopyFormulas(DestinationRegion, DestinationRange, offset, ObjectType, Nothing)
                            End If
                        End If
                    End If
                End If

                If suppressionRangeAdjacent AndAlso NameManager.GetSuppressPressed(Worksheet) Then
                    'get the suppression range for the worksheet
                    Dim resolvedSuppressRange As IRange = NameManager.GetResolvedZeroSuppresion(Worksheet)
                    Dim suppressRange As String = ExcelReferenceManager.FullyQualifyReference(resolvedSuppressRange.Address(True, True), Worksheet.Name)

                    ' There has been an issue with Zero suppression and Sum(if(...)) summation of entries. Specifically the result of 
                    ' summations of about 20,000 cells or more, each summation containing many, many if conditionals ranging over ranges
                    ' with alot of empty cells (2 - 3 to 1 empty filled cell ratio)
                    ' It has been seen where sporadicaly one of the cells in the zero suppression range summation will result in an 
                    ' error returning incorrect summations. Calling Worksheet.Calculate() after the changes to the Excel Sheet are
                    ' made fixes the issue, and has much less performance impact on the overall refresh than manual calculation.

                    Worksheet.Calculate()

                    ' If #N/A cells remain after recalculation, suppression is postponed. During a
                    ' refresh the sheet is only flagged for later. Otherwise suppression waits
                    ' until no queries are executing and the range is free of #N/A, then runs on
                    ' the dispatcher captured here.
                    If SuppressionHelpers.rangeContainsNA(suppressRange) Then
                        If RefreshHelpers.IsRefreshing Then
                            ' now to handle the deffered application of suppression..
                            SuppressionHelpers.ApplySuppressNeeded(Worksheet.Name) = True
                        Else
                            'Post to the GUI Thread for supression...
                            Dim uiDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
                            ' The range check and the suppression both go through the captured
                            ' dispatcher, so the worksheet is only touched from the thread that
                            ' started the update. Because of OnlyOnRanToCompletion, a faulted or
                            ' cancelled wait skips suppression without any error.
                            ThreadUtil.WaitFor(Function() Not QueryExecuter.QueriesExecuting,
                                               Function() uiDispatcher.InvokeAndWait(Of Boolean)(Function() Not SuppressionHelpers.rangeContainsNA(suppressRange))) _
                                .ContinueWith(Sub(completed) uiDispatcher.InvokeAndWait(Sub() SuppressionHelpers.SuppressRange(suppressRange)),
                                              TaskContinuationOptions.OnlyOnRanToCompletion)
                        End If
                    Else
                        ' Turns out that Calculate() fixes both issues
                        SuppressionHelpers.SuppressRange(resolvedSuppressRange)
                    End If
                End If

            Catch ex As InsightException
                ' The message is prefixed with the list name. The inner exception of the caught
                ' error is kept, not the caught error itself.
                Throw New InsightException($"Error updating the list '{List.DisplayName}'{Environment.NewLine}{Environment.NewLine}{ex.Message}", ex.InnerException)
            Finally
                ' Excel state is restored before the manager is disposed, including when an
                ' exception is thrown.
                stateManager.RestoreState()
                stateManager.Dispose()
            End Try

            Return DestinationRange
        End Function

        ''' <summary>
        ''' Determines if the sort and Insert strategy should be used for this list. This is used when the 
        ''' primary sort column is not the primary result column meaning that exising client data must be
        ''' moved to enable the sort order to be correct. The merge is done using a datatable of the list
        ''' data.
        ''' </summary>
        Private Function UseDataTableMerge() As Boolean
            If RefreshMode.HasFlag(ListRefreshFlags.RemoveSubtotals) Then
                Return False
            ElseIf ExecutionResult.Rows.Count >= Connection.MaxRecords Then
                'The MaxRecords includes an extra record to determine if more records would have been returned
                Return False
            Else
                Dim needsReMerge As Boolean = False

                ''work out if the primary sort column has changed since the last refresh
                Dim primarySortItemChanged As Boolean
                ' The primary sort counts as changed when one side has sort items and the other
                ' has none. When both have items, their first items are compared.
                If OriginalSortItems Is Nothing Then
                    primarySortItemChanged = (SortItems IsNot Nothing)
                ElseIf OriginalSortItems.Any = False Then
                    primarySortItemChanged = (SortItems IsNot Nothing AndAlso SortItems.Any)
                ElseIf SortItems Is Nothing Then
                    primarySortItemChanged = (OriginalSortItems IsNot Nothing)
                ElseIf SortItems.Any = False Then
                    primarySortItemChanged = OriginalSortItems.Any
                Else
                    primarySortItemChanged = Not New QueryItemComparer().Equals(OriginalSortItems.First(), SortItems.First())
                End If

                If primarySortItemChanged OrElse SelectedItems.GetAggregateItems.Any Then
                    'then the current sort order is determined by excel
                Else
                    ' Not an aggregate query...

                    If Not OriginalSelectItems.HasAtLeast(PrimarySortColumnIndex + 1) OrElse SelectedItems.Contains(OriginalSelectItems(PrimarySortColumnIndex), New QueryItemComparer()) Then
                        ' and there are rows in the query...
                        If ExecutionResult.Rows.Count > 0 Then
                            ' then we need the datatable based merge.
                            needsReMerge = True
                        End If
                    End If
                End If

                Return needsReMerge
            End If
        End Function

        Private Sub SetSuppressionRangeToListSize()
            Dim suppresionRange As IRange = NameManager.GetZeroSuppresion(Worksheet)
            Dim recaculateRange As IRange = Nothing

            Select Case ObjectType
                Case XDIFObjectType.HeaderColumnList
                    ' The new name keeps the suppression range's rows or columns across the list's
                    ' other axis and replaces the existing sheet-level name.
                    recaculateRange = Worksheet.Range(suppresionRange.RowFirst, suppresionRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)

                Case XDIFObjectType.HeaderRowList
                    recaculateRange = Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, suppresionRange.ColumnFirst, suppresionRange.ColumnLast)
            End Select

            Worksheet.Names.Add("REP7CR", recaculateRange, DataObject.ForceShowNames)
        End Sub

        Public Overrides Sub BuildAndSave(options As ArgumentsDialogOptions)
            If options Is Nothing Then Throw New ArgumentNullException("options")

            MyBase.BuildAndSave(options)
        End Sub

        Public Overloads Sub ValidateDestination(isInserting As Boolean)
            Dim range As IRange = Nothing
            Dim numResultRows As Integer = 0

            'we do not want to just check the length of DestinationRange as a cell might have text in it that is too long and the length would not change
            If ExecutionResult IsNot Nothing Then
                ' Offset counts from the starting cell, so one is subtracted. For example, 10 rows
                ' with headers gives an offset of 10, which spans 11 cells. The offset is never
                ' below 1.
                numResultRows = ExecutionResult.Rows.Count - 1
            End If

            If InsertColumnHeaders Then numResultRows += 1
            If numResultRows < 1 Then numResultRows = 1

            Dim numListColumns As Integer = 1
            ' Column width is taken from the selected items only when there is no connection or
            ' the sheet already holds destination names. Otherwise one column is assumed.
            If Connection Is Nothing OrElse DestinationRangeHelpers.GetDestinationRangeNames(Worksheet).Any Then
                If SelectedItems IsNot Nothing AndAlso SelectedItems.Any Then
                    numListColumns = SelectedItems.Count
                End If
            End If

            Try
                Select Case ObjectType
                    Case XDIFObjectType.HeaderColumnList
                        range = StartingCell.Worksheet.Range(StartingCell, StartingCell.Offset(numListColumns - 1, numResultRows))
                    Case XDIFObjectType.HeaderRowList, XDIFObjectType.DataColumnRange
                        range = StartingCell.Worksheet.Range(StartingCell, StartingCell.Offset(numResultRows, numListColumns - 1))
                End Select

            Catch comError As COMException When comError.ErrorCode = -2146827864
                Throw New InsightException($"Cannot {If(isInserting, "insert", "update")} this list as the destination range has been deleted")

            Catch ex As COMException
                If isInserting Then
                    Throw New InsightException("You cannot insert this list as it is too large to fit in the worksheet.")
                Else
                    Throw New InsightException($"The list '{XDIFObject.Description}' failed whilst inserting results: The resulting list is too large to fit in the worksheet.")
                End If
            End Try

            If isInserting Then
                MyBase.ValidateDestination(range)
            Else
                ' Following test may take out the DestinationRange name.
                range.WriteTest(ObjectType)
            End If
        End Sub

        Private Function CreateShape(startingCell As IRange) As IRange
            If startingCell Is Nothing Then Throw New ArgumentNullException("startingCell")

            Dim range As IRange = Nothing
            Dim visibleSelectItemCollection As IEnumerable(Of SelectItem) = SelectedItems.GetVisibleSelectItems()

            Dim numListColumns As Integer = If(visibleSelectItemCollection.Any, visibleSelectItemCollection.Count(), ExecutionResult.Columns.Count)
            Dim numResultRows As Integer = ExecutionResult.Rows.Count

            ' An empty result still gets one row for the message cell. For example, 5 rows with
            ' headers and 3 visible columns starting at B2 gives B2:D7 for a row list, or three
            ' rows by six columns for a column list.
            If numResultRows = 0 Then numResultRows = 1 ' leave room for the message cells
            If InsertColumnHeaders Then numResultRows += 1

            Select Case ObjectType
                Case XDIFObjectType.HeaderColumnList
                    range = startingCell.Worksheet.Range(startingCell.RowFirst, startingCell.RowFirst + numListColumns - 1, startingCell.ColumnFirst, startingCell.ColumnFirst + numResultRows - 1)
                Case XDIFObjectType.HeaderRowList
                    range = startingCell.Worksheet.Range(startingCell.RowFirst, startingCell.RowFirst + numResultRows - 1, startingCell.ColumnFirst, startingCell.ColumnLast + numListColumns - 1)
                Case Else
                    Throw New NotSupportedException()
            End Select

            Return range
        End Function
    End Class

End Namespace
