' Places a selection list on a worksheet, sizing and filling its destination range from the
' visible select items and the result of a query. A plane decides the layout: Horizontal lays one
' item per column, and any other plane lays them down rows. The plane is read lazily, from the
' saved plane name for existing lists or inferred from the range's shape, and the parameterless
' SaveDefinition writes it back. Build drives the main flow: it raises Updating, which can cancel,
' checks the space needed, resizes DestinationRange, clears cells the list no longer covers, shows
' the lookup button, formats, fills, and raises Updated. NewRange handles resizing, and Delete and
' Clear remove the list, the lookup button and the column named by the validation list name.
Imports System.ComponentModel
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Namespace Fenmetia.Insight

    ''' <summary>
    ''' Creates a data validation list on the worksheet
    ''' </summary>
    Public NotInheritable Class DataValidation
        Inherits DataListBase
        ''' <summary>
        ''' Deferred so ResolvePlane runs only on the first read of Plane, using the object's state
        ''' at that time rather than during construction.
        ''' </summary>
        Private _plane As New Lazy(Of Plane)(AddressOf ResolvePlane)
        Public Sub New(ByVal startingCell As IRange, ByVal list As Configuration.List, ByVal objectType As Configuration.XDIFObjectType)
            MyBase.New(startingCell, list, objectType)
        End Sub
        ''' <summary>
        ''' Builds the DataValidation object based on an existing Data Validation Range found on the associated worksheet
        ''' </summary>
        ''' <param name="uniqueId">The RangeUid found on a Worksheet_NameManager</param>
        ''' <param name="application">The instance of Insight.Interfaces.Excel.IApplication tied to the workbook in question</param>
        ''' <exception cref="ArgumentNullException">uniqueId is null or empty</exception>
        ''' <exception cref="ArgumentNullException">application is null</exception>
        ''' <exception cref="InsightException">uniqueId is not a UniqueId contained on the workbook</exception>
        Public Sub New(ByVal uniqueId As String, ByVal application As IApplication)
            MyBase.New(uniqueId, application)
        End Sub

        Public Sub New(ByVal uniqueId As String, ByVal application As IApplication, ByVal fixDestinationRange As Boolean)
            MyBase.New(uniqueId, application, fixDestinationRange)
        End Sub
#Region "Properties"
        Public ReadOnly Property VisibleSelectItemsCount As Integer
            Get
                ' Never below 1, so a list with no visible items, or with SelectedItems Nothing,
                ' still takes one cell: 0 items gives 1 and 3 items gives 3. SetDestinationRange
                ' and InferPlane both size from this.
                Return Math.Max(1, If(SelectedItems Is Nothing, 0, SelectedItems.GetVisibleSelectItems.Count))
            End Get
        End Property

        ''' <summary>
        ''' The setter is private and is only used by NewRange after it infers a new plane from the
        ''' resized range.
        ''' </summary>
        Public Property Plane As Plane
            Get
                Return _plane.Value
            End Get
            Private Set(ByVal value As Plane)
                ' The new Lazy returns the given value, so later reads never run ResolvePlane
                ' again.
                _plane = New Lazy(Of Plane)(Function() value)
            End Set
        End Property

        ''' <summary>
        ''' Data Validation Lists do not increase or decrease the number of rows
        ''' </summary>
        Public Overrides ReadOnly Property NumRowsDifference As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Build shows the lookup button only while this is True and the worksheet's contents are
        ''' not protected.
        ''' </summary>
        Public Property ShowLookupButton As Boolean = True
#End Region
        ''' <summary>
        ''' Does nothing here; the header, alignment and number formats are applied by SetFormats
        ''' during Build when AutoFormat is on.
        ''' </summary>
        Public Overrides Sub ApplyStyle()
        End Sub

        Public Overrides Sub Clear()
            ' Passes True, so the base data clear runs as well as the validation and lookup
            ' removal.
            Clear(True)
        End Sub

        ''' <summary>
        ''' Clears every cell except the top-left one. For C5:E7 it clears C6:E7 and then D5:E7,
        ''' which leaves only C5.
        ''' </summary>
        Private Sub ClearEmptyCells()
            If DestinationRange.RowCount > 1 AndAlso DestinationRange.ColumnCount > 1 Then
                ClearCells(DestinationRange.Worksheet.Range(DestinationRange.RowFirst + 1, DestinationRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast))
                ClearCells(DestinationRange.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst + 1, DestinationRange.ColumnLast))
            ElseIf DestinationRange.RowCount > 1 Then
                ClearCells(DestinationRange.Worksheet.Range(DestinationRange.RowFirst + 1, DestinationRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast))
            ElseIf DestinationRange.ColumnCount > 1 Then
                ClearCells(DestinationRange.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst + 1, DestinationRange.ColumnLast))
            End If
        End Sub

        Private Sub ClearEmptyCells(ByVal originalRange As IRange)
            ' Only the cells of the old range that the new DestinationRange no longer covers are
            ' cleared; when Subtract returns Nothing, nothing is cleared.
            Dim range = originalRange.Subtract(DestinationRange)
            If (range IsNot Nothing) Then
                ClearCells(range)
            End If
        End Sub

        Private Sub SetDestinationRange(ByVal desiredRange As IRange)
            With desiredRange
                ' Starts from the desired range's own last row and column, and only the dimension
                ' along the plane is replaced by the item count.
                Dim rowLast = .RowLast, colLast = .ColumnLast
                ' Horizontal lays items across columns, so the columns grow with the item count.
                ' Example: start C5, 3 items, headers on gives C5:E6. Otherwise items run down
                ' rows and the column span is kept.
                If Plane = Plane.Horizontal Then
                    colLast = .ColumnFirst + VisibleSelectItemsCount - 1
                    If InsertColumnHeaders Then rowLast += 1
                Else
                    rowLast = .RowFirst + VisibleSelectItemsCount - 1
                End If
                ' MergeCells is a Boolean only when the whole range is uniformly merged or
                ' unmerged, so a mixed range skips this. When it is merged, the end row and column
                ' grow to at least those of the merge area of .Cells(1, -1), so the list never
                ' ends inside a merged block.
                If TypeOf .MergeCells Is Boolean AndAlso CBool(.MergeCells) Then
                    rowLast = Math.Max(rowLast, .Cells(1, -1).MergeArea.RowLast)
                    colLast = Math.Max(colLast, .Cells(1, -1).MergeArea.ColumnLast)
                End If
                ' The result always keeps the desired range's first row and first column.
                DestinationRange = .Worksheet.Range(.RowFirst, rowLast, .ColumnFirst, colLast)
            End With
        End Sub

        Public Overrides Function Build() As IRange
            ' Recorded even when the build is skipped by a refresh or cancelled.
            BuildStartedAt = Now
            ' While a refresh is running the range is returned unchanged, and neither Updating nor
            ' Updated is raised.
            If RefreshHelpers.IsRefreshing Then Return DestinationRange
            Dim args = New CancelEventArgs
            OnUpdating(args)
            ' A cancel returns before the Try, so OnUpdated is not raised in that case.
            If args.Cancel Then Return DestinationRange
            Try
                Dim currentCells As IRange
                ' Shared workbooks are rejected inside the Try, so the Finally still raises
                ' OnUpdated.
                If DestinationRange.Worksheet.Parent.MultiUserEditing Then
                    Throw New InsightException(String.Format("This workbook is currently shared. '{0}' cannot be updated.", XDIFObject.Description))
                End If
                ' Captured before the resize so that ClearEmptyCells can later clear what the old
                ' layout covered and the new one does not.
                currentCells = Me.DestinationRange.Cells

                StartingCell.Validation.Delete()

                ' New lists anchor at StartingCell, and existing lists anchor at the cells they
                ' already occupy.
                Dim topLeftCell = If(IsNew, StartingCell, currentCells)

                Dim selectItems As IEnumerable(Of SelectItem) = SelectedItems.GetVisibleSelectItems
                ' Runs only when headers are newly switched on. It checks the row below the anchor
                ' across one column per item. If that check throws an InsightException, False is
                ' stored under the ShowColumnHeaders name before the exception is rethrown.
                If selectItems.Any And InsertColumnHeaders And Not HadHeaders Then
                    Try
                        Dim headers = topLeftCell.Worksheet.Range(topLeftCell.RowFirst + 1, topLeftCell.RowLast + 1, topLeftCell.ColumnFirst, topLeftCell.ColumnFirst + selectItems.Count - 1)
                        ValidateDestination(headers)
                    Catch ex As InsightException
                        topLeftCell.Worksheet.Names.Add(NameManager.ShowColumnHeaders, False, ForceShowNames)
                        Throw
                    End Try
                End If

                SetDestinationRange(If(IsNew, StartingCell, currentCells))
                topLeftCell = Nothing

                ' Shrinking an existing list from C5:C8 to C5:C6, for example, clears C7:C8.
                ClearEmptyCells(currentCells)

                ' Only the part inside UsedRange is checked; cells outside it hold nothing, so a
                ' list wholly outside it (as on an empty sheet) needs no check.
                Dim usedCells = If(IsNew, Application.Intersect(DestinationRange, DestinationRange.Worksheet.UsedRange), Nothing)
                ' Existing lists get Nothing here and their cells are not checked again.
                If usedCells IsNot Nothing Then ValidateDestination(usedCells)
                If ShowLookupButton And Not DestinationRange.Worksheet.ProtectContents Then
                    Dim activeCell = Application.ActiveCell
                    Dim isMergedCell = False
                    ' The button is attached to the active cell, using the row or column of the
                    ' list that passes through that cell; the merged flag is not used afterwards.
                    activeCell.ShowLookupButton(GetLookupRange(activeCell, isMergedCell))
                End If
                Dim data = GetDataTableToInsert()

                Dim selectionChanged As Boolean
                ' New lists leave selectionChanged False; AutoFormat still formats them because of
                ' the IsNew test below.
                If Not IsNew Then
                    ' An existing list counts as changed when items were removed or when
                    ' GetChangedSelectItemIndexes(True) reports any index, and only then is it
                    ' reformatted.
                    selectionChanged = OriginalSelectItems.Count > SelectedItems.Count
                    If Not selectionChanged Then selectionChanged = GetChangedSelectItemIndexes(True).Any
                End If
                If AutoFormat And (IsNew Or selectionChanged) Then
                    SetFormats()
                End If
                ' Footers are never written by this list.
                FillRange(data, InsertColumnHeaders, False)
                ' Columns are auto-sized only on the first build, so the widths of existing lists
                ' are left as they are.
                If IsNew Then ResizeColumns()
            Finally
                OnUpdated(EventArgs.Empty)
            End Try
            Return DestinationRange
        End Function

        Private Sub SetFormats()
            ' Formats one destination column per visible item, from column 1 to the item count.
            Dim selectItems As IEnumerable(Of SelectItem) = SelectedItems.GetVisibleSelectItems
            For index = 1 To selectItems.Count
                ' Any exception for one column is caught and ignored, and formatting goes on with
                ' the next column.
                Try
                    If InsertColumnHeaders Then
                        DestinationRange.Cells(1, index).Font.Bold = True
                        DestinationRange.Cells(1, index).Borders(xlBordersIndex.xlEdgeBottom).LineStyle = xlLineStyle.xlContinuous
                    Else
                        DestinationRange.Cells(1, index).Font.Bold = False
                        ' Borders are removed only when the list had headers before, so a list
                        ' that never had headers keeps any borders it has.
                        If HadHeaders Then DestinationRange.Cells(1, index).Borders.LineStyle = xlLineStyle.xlLineStyleNone
                    End If
                    Dim column = selectItems(index - 1).Column
                    DestinationRange.Columns(index).TrySetHorizontalAlignmentX(column)
                    DestinationRange.Columns(index).TrySetVerticalAlignmentX(column)
                    If Not String.IsNullOrWhiteSpace(column.FormatString) Then
                        ' The number format goes only on the bottom cell of the column, which with
                        ' headers on is the data cell below the header.
                        DestinationRange.Cells(DestinationRange.RowCount, index).TrySetNumberFormatX(column.FormatString)
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        Protected Friend Overrides Function FillRange(ByVal fillData As System.Data.DataTable, ByVal includeColumnHeaders As Boolean, ByVal includeFooter As Boolean) As Boolean
            Dim ranges As IEnumerable(Of IRange)
            ' Existing lists refill each non-blank cell of the first column (Horizontal) or first
            ' row. When GetNonBlankCells gives Nothing, they fall back to Cells(1, -1).
            If IsNew Then
                ranges = DestinationRange.Cells(1, -1)
            Else
                If Plane = Plane.Horizontal Then
                    ranges = If(DestinationRange.Columns(1).GetNonBlankCells(Nothing), DestinationRange.Cells(1, -1))
                Else
                    ranges = If(DestinationRange.Rows(1).GetNonBlankCells(Nothing), DestinationRange.Cells(1, -1))
                End If
            End If
            Dim fillIt = False
            ' Each anchor range gets the data row matching the value it currently shows, then that
            ' row is written through the private overload.
            For Each rng In ranges
                fillIt = fillIt And FillRange(GetExecutionResultMatchingRowValues(fillData, rng), includeColumnHeaders, rng)
            Next
            Return fillIt
        End Function

        Public Function SetSelectedValues(ByVal values As Collections.IList) As Boolean
            ' Writes into the list row or column that passes through the application's active
            ' cell.
            Return SetSelectedValues(values, ExcelProviders.Application.ActiveCell)
        End Function

        Public Function SetSelectedValues(ByVal values As Collections.IList, ByVal activeCell As IRange) As Boolean
            Dim isMergedCell As Boolean = False
            ' GetLookupRange picks the list row (Horizontal) or list column under activeCell, or
            ' its merge area, as the target.
            Return FillRange(values, InsertColumnHeaders, GetLookupRange(activeCell, isMergedCell))
        End Function

        Private Shared Function ConvertFrom2DArray(ByVal valuesArray As Object(,), ByVal selectItems As ICollection(Of SelectItem)) As IEnumerable(Of Object)
            Dim values As New List(Of Object)
            ' Walks the array's second dimension, giving one output value per column of the array.
            For index = 0 To valuesArray.GetLength(1) - 1
                ' With more than one row, each column becomes one "{a,b,...}" text. Dates are
                ' converted first and Nothing items appear as "Nothing". The length limit is two
                ' below MaxFormulaLength, matching the two braces added around it. A 1x3 array
                ' gives its three values as they are, and a 2x3 array gives three braced texts of
                ' two values each.
                If valuesArray.GetLength(0) > 1 Then
                    Dim newValues As New List(Of Object)
                    For jindex = 0 To valuesArray.GetLength(0) - 1
                        Dim newValue = valuesArray(jindex, index)
                        If TypeOf (newValue) Is Date Then
                            Dim d = CType(newValue, Date)
                            newValue = DataTypeConvertor.Convert(newValue, Interfaces.Excel.DataType.DateTime)
                        End If
                        newValues.Add(newValue)
                    Next
                    values.Add("{" & newValues.ToCSVString(True, FormatStringManager.MaxFormulaLength - 2, ",", "Nothing", Nothing) & "}")
                Else
                    values.Add(valuesArray(0, index))
                End If
            Next
            Return values
        End Function

        Private Overloads Function FillRange(ByVal values As Collections.IList, ByVal includeColumnHeaders As Boolean, ByVal range As IRange) As Boolean
            ' Writes one value per visible item, in item order, taking the item's column data type
            ' into account through SetCultureFormats.
            Dim selectItems = SelectedItems.GetVisibleSelectItems
            Dim list As IEnumerable(Of Object)
            If TypeOf values Is Object(,) Then
                list = ConvertFrom2DArray(CType(values, Object(,)), selectItems)
            Else
                list = values.Cast(Of Object)
            End If
            Dim rng = range.Cells(1, -1)
            If selectItems.Count > 0 Then
                Dim column = 1
                Dim row = 1
                For index = 0 To selectItems.Count - 1
                    ' Horizontal places item i at column i+1 of row 1. Otherwise the column stays
                    ' 1 and item i goes to row i+1.
                    If Plane = Plane.Horizontal Then
                        column = index + 1
                        row = 1
                    Else
                        row = index + 1
                    End If
                    ' With headers, the alias goes into the header row of DestinationRange and the
                    ' value moves down one row. For 3 Horizontal items, the aliases fill
                    ' DestinationRange row 1, columns 1-3, and the values fill row 2 of the
                    ' target.
                    If includeColumnHeaders Then
                        DestinationRange.Cells(1, column).Value = selectItems(index).ColumnAlias
                        row += 1
                    End If
                    rng.Cells(row, column).Value = DataObject.SetCultureFormats(list(index), selectItems(index).Column.DataType)
                Next
            ElseIf list.Count > 0 Then
                rng.Value = list.First
            End If
            Return True
        End Function

        Public Overrides Function Delete(ByVal worksheet As IWorksheet, Optional ByVal clearData As Boolean = True) As Boolean
            Dim worksheetApplication = worksheet.Application
            Dim stateManager As New ExcelStateManager
            Try
                ' SetToManual and RestoreState are paired through the Finally, so the earlier
                ' state comes back even when removal throws.
                stateManager.SetToManual()
                RemoveAssociatedListObjects()
                Try
                    ' clearData False keeps the cell values and still removes the validation, the
                    ' lookup button and the validation list column.
                    Clear(clearData)
                    Dim msg = "An error occurred removing the {0} '{1}' - {2} "
                    If RefreshErrorsoccurred Then
                        InsightMsgBox.Show(String.Format(msg, XDIFObject.GetTypeDescription, XDIFObject.Description, "could not clear the value for at least one cell. "))
                    End If
                Finally
                    ' In the Finally, so this object's names are deleted even when Clear throws.
                    NameManager.DeleteObjectNames(UniqueId, Application)
                End Try
            Finally
                stateManager.RestoreState()
            End Try
            Return True
        End Function

        Private Function GetExecutionResultMatchingRowValues(ByVal data As Data.DataTable, ByVal range As IRange) As Collections.IList
            Dim values As Collections.IList = Nothing
            Dim columnIndex = 0
            Dim selectItemIndex = 1
            ' Chooses a key column. The first changed index names both the data column and the
            ' 1-based cell position to read.
            Dim changedList = GetChangedSelectItemIndexes()
            Dim changedIndexes = changedList(False)
            If changedIndexes.Any Then
                columnIndex = changedIndexes.First
                selectItemIndex = columnIndex + 1
            Else
                ' When no changed index is reported, the key is the first selected item also found
                ' among the original items by QueryItemComparer. Its current index is the data
                ' column, and its original position is the cell to read. Example: originals A,B
                ' and selection B,C give data column 0 and cell 2, which still holds B's old
                ' value.
                Dim qic As New QueryItemComparer
                For Each selectItem In SelectedItems
                    Dim selectItem1 = selectItem
                    Dim originalSelectItem = OriginalSelectItems.FirstOrDefault(Function(si) qic.Equals(si, selectItem1))
                    If originalSelectItem IsNot Nothing Then
                        columnIndex = SelectedItems.IndexOf(selectItem)
                        selectItemIndex = OriginalSelectItems.IndexOf(originalSelectItem) + 1
                        Exit For
                    End If
                Next
            End If


            Dim value As Object
            Select Case Plane
                Case Plane.Horizontal
                    value = range.Item(1, selectItemIndex).Value
                Case Else
                    value = range.Item(selectItemIndex, 1).Value
            End Select
            ' Object.Equals matches type as well as value, so a Double cell value does not match
            ' an Integer in the data column.
            If data.Rows.Count > 0 AndAlso data.Rows(0).ItemArray.Length > 0 Then
                values = data.Rows.OfType(Of System.Data.DataRow).FirstOrDefault(Function(dr) Object.Equals(dr.Item(columnIndex), value))?.ItemArray
            End If
            ' When no row matches, or the table is empty, the values of the first row are used.
            If values Is Nothing Then
                values = GetExecutionResultFirstRowValues(data)
            End If
            Return values
        End Function
        Public Function GetExecutionResultFirstRowValues(ByVal data As System.Data.DataTable) As Collections.IList
            Dim values As New ArrayList
            ' An empty table, or a first row with no items, gives the single text "Empty List", so
            ' callers always get at least one value.
            If data.Rows.Count > 0 AndAlso data.Rows(0).ItemArray.Length > 0 Then
                For Each o In data.Rows(0).ItemArray
                    Dim v = o
                    values.Add(v)
                Next
            Else
                values.Add("Empty List")
            End If
            Return values
        End Function

        ''' <summary>
        ''' Returns the first value from the first row of the result.
        ''' </summary>
        Public Shared Function GetExecutionResultFirstValue(ByVal data As System.Data.DataTable) As Object
            ' The same empty rule applies: the "Empty List" text is returned rather than Nothing.
            If data.Rows.Count > 0 AndAlso data.Rows(0).ItemArray.Length > 0 Then
                Return data.Rows(0).Item(0)
            End If
            Return "Empty List"
        End Function


        Friend Overloads Sub Clear(ByVal clearData As Boolean)
            DestinationRange.Validation.Delete()
            DestinationRange.Worksheet.RemoveLookupButton
            ' When a validation list name exists for this UniqueId, the entire worksheet column it
            ' refers to is deleted, along with everything else in that column.
            Dim validationListName = NameManager.GetValidationListName(UniqueId, Application)
            If validationListName IsNot Nothing Then
                validationListName.RefersToRange.EntireColumn.Delete()
            End If
            ' Number formats go back to General. The second argument is True only when the sheet's
            ' contents are unprotected.
            DestinationRange.TrySetNumberFormatX("General", Not DestinationRange.Worksheet.ProtectContents)
            If clearData Then
                MyBase.Clear()
            End If
        End Sub
        ''' <summary>
        ''' Saves the definition of the Data Validation object to the worksheet
        ''' </summary>
        ''' <param name="destinationCell">If Nothing, uses the object's DestinationRange, otherwise uses the Provided Destination Cell as the StartingCell.</param>
        Public Overloads Sub SaveDefinition(ByVal worksheet As Interfaces.Excel.IWorksheet, ByVal destinationCell As IRange)
            ' A non-Nothing destinationCell replaces DestinationRange as the range that is saved
            ' and passed to the triggers.
            Dim destination = DestinationRange
            If destinationCell IsNot Nothing Then destination = destinationCell


            Dim objectNameManager As New NameManager(Me.UniqueId, worksheet.Application)

            Dim names = worksheet.Names
            ' Three names are written: the destination, the object type, and a name-friendly form
            ' of the source list's name. Unlike the parameterless override, no plane name is
            ' written here.
            names.Add(objectNameManager.DestinationRangeName, destination, ForceShowNames)
            names.Add(objectNameManager.ObjectTypeName, ObjectType.ToString, ForceShowNames)
            names.Add(objectNameManager.SourceObjectName, NameManager.GetNameFriendlyString(List.Name), ForceShowNames)

            ' Triggers are added to the workbook of the current DestinationRange, even when
            ' another destinationCell was given.
            TriggerHelper.AddOrUpdateTriggers(DestinationRange.Worksheet.Parent, objectNameManager, UserValues, destination)

        End Sub
        Public Overrides Sub SaveDefinition()
            MyBase.SaveDefinition()
            ' Written after the base definition. ResolvePlane reads this name back for existing
            ' lists and infers the plane only when the name is absent.
            NameManager.Worksheet.Names.Add(NameManager.PlaneName, Plane.ToString, ForceShowNames)

        End Sub

        Public Overloads Sub ValidateDestination()
            Dim range As IRange = Nothing
            ' Checks the application's active cell as the destination.
            range = ExcelProviders.Application.ActiveCell
            ValidateDestination(range)
        End Sub

        Public Sub NewRange(ByVal range As IRange)
            ' A new list has no cells to clear yet, so only its StartingCell moves.
            If Me.IsNew Then
                Me.StartingCell = range
                Return
            End If

            ' Nothing happens when the new range has the same A1 address as the current
            ' destination.
            If range.Address(, , xlReferenceStyle.xlA1) <> DestinationRange.Address(, , xlReferenceStyle.xlA1) Then
                Dim destinationNames = NameManager.GetDestinationNames(range.Worksheet)
                For Each name In destinationNames
                    ' A resize is refused when it overlaps any destination name that does not
                    ' contain this object's UniqueId, that is, another object's list.
                    If Not name.Name.Contains(NameManager.UniqueId) AndAlso range.Intersects(name.RefersToRange) Then
                        Throw New InsightException("Unable to resize list: " & Configuration.ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Existing_List") &
                                                   ControlChars.NewLine & ControlChars.NewLine &
                                                   Configuration.ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Existing_List_Solutions"))
                    End If
                Next

                Dim clone = DestinationRange.Clone

                Dim currentPlane = Plane
                ' The plane is inferred again from the new range before sizing. The resulting
                ' destination follows the item count, so it can differ from the given range.
                Plane = InferPlane(range)

                SetDestinationRange(range)

                ' With the same plane, only the dropped cells are cleared, so shrinking C5:C8 to
                ' C5:C6 clears C7:C8. A changed plane swaps rows and columns, so the whole old
                ' range is cleared.
                If Plane = currentPlane Then
                    Dim removedRange = clone.Subtract(DestinationRange)
                    If removedRange IsNot Nothing Then
                        ClearCells(removedRange)
                    End If
                Else
                    ClearCells(clone)
                End If
            End If
        End Sub

        Private Function ResolvePlane() As Plane
            ' New lists, and existing lists with no saved plane name, infer the plane from their
            ' range.
            If IsNew OrElse NameManager.GetPlaneName Is Nothing Then Return InferPlane()
            Return NameManager.GetPlane.Value
        End Function

        Private Function InferPlane(ByVal range As IRange) As Plane
            Dim result As Plane

            With range
                ' A range no wider than the item count is Horizontal, so a single cell is always
                ' Horizontal. Otherwise a wider range is Vertical and a taller one Horizontal, and
                ' a square range compares total width with total height. With 3 items, A1:E2 has 5
                ' columns against 2 rows and so is Vertical.
                If .ColumnCount <= VisibleSelectItemsCount Then
                    result = Plane.Horizontal
                ElseIf .ColumnCount > .RowCount Then
                    result = Plane.Vertical
                ElseIf .RowCount > .ColumnCount Then
                    result = Plane.Horizontal
                ElseIf .TotalColumnWidth > .TotalRowHeight Then
                    result = Plane.Vertical
                Else
                    result = Plane.Horizontal
                End If

            End With
            Return result
        End Function


        Private Function InferPlane() As Plane
            ' Uses StartingCell for new lists and the current DestinationRange for existing ones.
            Return InferPlane(If(IsNew, StartingCell, DestinationRange))
        End Function


        Public Function GetLookupRange(ByVal fromCell As IRange, Optional ByRef isMergedCell As Boolean = Nothing) As IRange
            Dim range As IRange
            ' Horizontal gives the active cell's row across the destination columns. Otherwise it
            ' gives the active cell's column down the destination rows.
            If Plane = Plane.Horizontal Then
                range = fromCell.Worksheet.Range(fromCell.RowFirst, fromCell.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)
            Else
                range = fromCell.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, fromCell.ColumnFirst, fromCell.ColumnLast)
            End If
            ' When the lookup range is uniformly merged, the merge area of its first cell is
            ' returned and isMergedCell is set True; otherwise the flag is reset to False.
            If TypeOf range.MergeCells Is Boolean AndAlso CBool(range.MergeCells) Then
                range = range.Cells(1, -1).MergeArea
                isMergedCell = True
            Else
                isMergedCell = False
            End If
            Return range
        End Function
    End Class
End Namespace
