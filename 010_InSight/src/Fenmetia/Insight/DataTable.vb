' Places a query result on a worksheet as a block of cells and keeps it in step on later
' refreshes. The first constructor prepares a new placement; the second reattaches, through
' NameManager, to a table already placed under a unique id. Build raises the updating event, which
' may cancel, then either inserts (shaping the range, filling it, optionally sizing and formatting
' columns) or updates (unlisting the Excel list object, clearing old output, resizing the region,
' refilling, reformatting and copying formulas), and raises the updated event afterwards.
' ApplyStyle turns the finished range into a list object named from the unique id, which the
' update path later finds by that name. Formatting and clearing read ResultColumns, which is
' rebuilt from the current execution result, and most Excel formatting failures are swallowed only
' when the sheet's contents are protected.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces

Namespace Fenmetia.Insight

    Public NotInheritable Class DataTable
        Inherits DataObject

        ''' <summary>
        ''' Last column list built by ResultColumns; returned unchanged when no execution result is
        ''' present, and Nothing until one has been built.
        ''' </summary>
        Private _resultColumns As Configuration.SelectItemCollection
        Private _autoformat As Boolean
        ''' <summary>
        ''' False by default, so a table has no header row unless a caller sets it or Delete reloads
        ''' it from the stored ShowColumnHeaders name.
        ''' </summary>
        Private _insertColumnHeaders As Boolean = False

        ''' <summary>
        ''' Used for a first placement: the definition is attached and the base class checks the
        ''' starting cell before anything is written, and IsNew sends Build down the insert path.
        ''' </summary>
        Public Sub New(ByVal startingCell As Interfaces.Excel.IRange, ByVal table As Configuration.Table)
            MyBase.New(startingCell)
            Me.ObjectType = XDIFObjectType.Table
            Me.XDIFObject = table
            MyBase.ValidateDestination(startingCell)
            Me.DestinationRange = startingCell
            Me.IsNew = True
        End Sub

        ''' <summary>
        ''' Reattaches to a table already on the sheet; XDIFObject is not set here and is loaded
        ''' later by the Table property, and this constructor does not set IsNew.
        ''' </summary>
        Public Sub New(uniqueId As String, application As Interfaces.Excel.IApplication)
            MyBase.New(uniqueId, application)
            DestinationRange = NameManager.GetDestinationRange(uniqueId, application)
            StartingCell = DestinationRange.Cells(1, -1)
        End Sub

        Public Overrides ReadOnly Property ResultColumns() As Configuration.SelectItemCollection
            Get
                ' Recomputed on every read while a result exists, so loops that read ResultColumns
                ' per column rebuild the list each time; without a result, the list cached by an
                ' earlier read is returned.
                If (Me.ExecutionResult IsNot Nothing) Then
                    Dim useColumns As IEnumerable(Of IDBTable)
                    ' The tables used by the query come from the result query text through the
                    ' connection's database model when the provider supports the query builder,
                    ' otherwise from the query definition's own list.
                    If Connection.DataProvider.SupportsQueryBuilder Then
                        useColumns = Connection.GetDBModel.GetTablesFromCommandText(XDIFObject.ResultQueryText)
                    Else
                        useColumns = XDIFObject.ResultQuery.UsedTables
                    End If
                    _resultColumns = Configuration.SelectItem.GetSelectItemsFromExecutionResultAndColumns(ExecutionResult,
                        DirectCast(XDIFObject, Configuration.Table).Columns,
                        Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject), useColumns)
                End If
                Return _resultColumns
            End Get
        End Property

        Public Property AutoFormat() As Boolean
            Get
                Return _autoformat
            End Get
            Set(ByVal value As Boolean)
                _autoformat = value
            End Set
        End Property

        Public Property InsertColumnHeaders() As Boolean
            Get
                Return _insertColumnHeaders
            End Get
            Set(ByVal value As Boolean)
                _insertColumnHeaders = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the definition lazily from TableManager by the object name stored for UniqueId,
        ''' which is how an instance made by the second constructor gets its XDIFObject.
        ''' </summary>
        Public ReadOnly Property Table() As Table
            Get
                If XDIFObject Is Nothing Then
                    Me.XDIFObject = Configuration.TableManager.Tables(NameManager.GetObjectName(UniqueId, Application))
                End If
                Return DirectCast(XDIFObject, Configuration.Table)
            End Get
        End Property

        ''' <summary>
        ''' Re-exposes the base result typed as a DataTable for the sizing, clearing and hashing
        ''' code below.
        ''' </summary>
        Public ReadOnly Property ExecutionResult As Data.DataTable
            Get
                Return MyBase.ExecutionResult
            End Get
        End Property

        Public Overrides Sub ApplyStyle()
            ApplyListObject()
        End Sub

        ''' <summary>
        ''' Returns True whatever happens; the header flag given to Excel follows
        ''' InsertColumnHeaders, so the list object only claims a header row when one was written.
        ''' </summary>
        Private Function ApplyListObject() As Boolean
            Dim FORCE As Boolean = True
            With ExcelProviders.Application.ActiveSheet.ListObjects
                'Change to prevent adding of header
                Dim hasHeaders As Interfaces.Excel.xlYesNoGuess
                ' FORCE is just True, so this selects xlYes exactly when InsertColumnHeaders is
                ' True.
                Select Case InsertColumnHeaders
                    Case FORCE
                        hasHeaders = Interfaces.Excel.xlYesNoGuess.xlYes
                    Case Else
                        hasHeaders = Interfaces.Excel.xlYesNoGuess.xlNo
                End Select
                Dim ListObject As Interfaces.Excel.IListObject
                ' Added to the active sheet's list objects over DestinationRange; UpdateTable
                ' searches the same active sheet for it.
                ListObject = .Add(Interfaces.Excel.xlListObjectSourceType.xlSrcRange, DestinationRange, False, hasHeaders, DestinationRange.Cells(1, -1))
                ' UpdateTable looks the list object up by this name: the UniqueId behind the
                ' prefix of the object's names, as a table name can't begin with a digit.
                ListObject.Name = Global.Fenmetia.Insight.NameManager.XDIFPrefix & UniqueId
            End With
            'this style has nothing to do with autoformat so just return success
            Return True
        End Function

        ''' <summary>
        ''' Raises OnUpdating first so a handler can cancel; when cancelled, nothing is written,
        ''' range stays Nothing and DestinationRange is set to Nothing as well. OnUpdated is raised
        ''' from Finally, so listeners see it even when insert or update throws.
        ''' </summary>
        Public Overrides Function Build() As Interfaces.Excel.IRange
            BuildStartedAt = Now()
            Dim range As Interfaces.Excel.IRange = Nothing
            If ObjectType = XDIFObjectType.None Then Throw New ArgumentException("Object type not set.")

            'check if the build should be canceled
            Dim args As New System.ComponentModel.CancelEventArgs
            OnUpdating(args)

            If Not args.Cancel Then
                Try
                    If Me.IsNew Then
                        range = InsertTable(StartingCell, ExecutionResult)
                    Else
                        range = UpdateTable(UniqueId, ExecutionResult)
                    End If
                Catch ex As Exception
                    Throw
                Finally
                    OnUpdated(EventArgs.Empty)
                End Try
            End If

            ' Reached only on success or cancellation, since the Catch rethrows; on cancellation
            ' this clears the stored destination.
            Me.DestinationRange = range
            Return range
        End Function

        ''' <summary>
        ''' New-table path: the range is shaped from the result before anything is written, then
        ''' filled, and sized and formatted only when AutoFormat is on.
        ''' </summary>
        Private Function InsertTable(startCell As Interfaces.Excel.IRange, result As Data.DataTable) As Interfaces.Excel.IRange

            ' Ensure normally hidden column placeholders are displayed

            Dim footerNeeded As Boolean = Me.FooterRequired()

            ' DestinationRange is replaced here, so every later step writes into the shaped range
            ' rather than the single starting cell.
            DestinationRange = Me.CreateShape(startCell)

            CreateListPlaceholder(DestinationRange, Me.Table.ShowEmptyText)

            If Not FillRange(result, InsertColumnHeaders, footerNeeded) Then
                ' A failed fill counts as a refresh error only when there was something to write;
                ' an empty result with no header or footer is not flagged.
                If InsertColumnHeaders OrElse footerNeeded OrElse result.Rows.Count > 0 Then
                    Me.RefreshErrorsoccurred = True
                End If
            End If
            If AutoFormat Then
                Me.SetRangeColumnWidths(DestinationRange)
                Me.SetFormats(DestinationRange, InsertColumnHeaders, footerNeeded)
            End If
            Return DestinationRange
        End Function

        ''' <summary>
        ''' Precondition: AutoFormat must be on, else InsightException. Body formats go first
        ''' because they are applied to whole columns of target, header and footer cells included,
        ''' and turn bold off; the header and footer steps then bold their own rows, so reversing
        ''' the order would unbold them.
        ''' </summary>
        Private Sub SetFormats(target As Interfaces.Excel.IRange, hasHeader As Boolean, hasFooter As Boolean)

            If Not AutoFormat Then
                Throw New Configuration.InsightException("Formats should not be set if the AutoFormat option has been turned off.")
            End If

            ' Set text format range for body section
            Me.SetBodyFormats(target)

            If hasHeader Then
                ' Set format for the header range
                Me.SetHeaderFormats(target)
            End If

            If hasFooter Then
                ' Set format for the footer range
                Me.SetFooterFormats(target)
            End If
        End Sub

        Private Sub SetFooterFormats(target As Interfaces.Excel.IRange)
            For ColCounter As Integer = 0 To ResultColumns.Count - 1
                ' The footer is the last row of target, one cell per result column, starting at
                ' column 1 of target.
                Dim footerRange As Interfaces.Excel.IRange = target.Cells(target.RowCount, ColCounter + 1)
                Try
                    footerRange.Font.Bold = True
                    footerRange.Borders(Interfaces.Excel.xlBordersIndex.xlEdgeTop).LineStyle = Interfaces.Excel.xlLineStyle.xlContinuous
                Catch
                    If Not footerRange.Worksheet.ProtectContents Then
                        Throw
                    End If
                End Try
                ExcelStateManager.Sleep()
            Next
        End Sub

        Private Sub SetHeaderFormats(target As Interfaces.Excel.IRange)
            For ColCounter As Integer = 0 To ResultColumns.Count - 1
                Dim horizontalAlignment As Configuration.HorizontalAlign = Nothing
                Dim verticalAlignment As Configuration.VerticalAlign = Nothing

                ' Set format for the header range
                Dim headerRange As Interfaces.Excel.IRange = target.Cells(1, ColCounter + 1)

                If Not Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                    horizontalAlignment = ResultColumns(ColCounter).Column.HorizontalAlign
                    verticalAlignment = ResultColumns(ColCounter).Column.VerticalAlign
                End If

                Try
                    headerRange.Font.Bold = True
                    headerRange.Borders(Interfaces.Excel.xlBordersIndex.xlEdgeBottom).LineStyle = Interfaces.Excel.xlLineStyle.xlContinuous
                    headerRange.HorizontalAlignment = GetXLHorizontalAlignment(horizontalAlignment)
                    headerRange.VerticalAlignment = GetXLVerticalAlignment(verticalAlignment)
                Catch ex As Exception
                    If Not headerRange.Worksheet.ProtectContents Then
                        Throw
                    End If
                End Try
                ExcelStateManager.Sleep()

            Next
        End Sub

        Private Sub SetBodyFormats(target As Interfaces.Excel.IRange)

            ' Turns False after the first failure on a protected sheet, after which every later
            ' column is skipped entirely, alignment included; a failure on column 0 leaves columns
            ' 1 onwards untouched.
            Dim setNumberFormat As Boolean = True

            For ColCounter As Integer = 0 To ResultColumns.Count - 1

                Dim selectItem As SelectItem = ResultColumns(ColCounter)
                Dim horizontalAlignment As Configuration.HorizontalAlign = Nothing
                Dim verticalAlignment As Configuration.VerticalAlign = Nothing
                Dim formatString As String = String.Empty
                Dim lineStyle As String = String.Empty

                If Not Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                    ' read formats from definition
                    If String.IsNullOrWhiteSpace(selectItem.Column.Formula) Then formatString = "@"
                    formatString = If(selectItem.Column.FormatString, formatString)

                    horizontalAlignment = selectItem.Column.HorizontalAlign
                    verticalAlignment = selectItem.Column.VerticalAlign
                End If

                ' Columns(n) is the nth column of target, so the header and footer cells receive
                ' the body format too.
                Dim bodyrange As Interfaces.Excel.IRange = target.Columns(ColCounter + 1)

                If setNumberFormat Then
                    Try
                        bodyrange.NumberFormat = formatString
                        ' Remove bold font for body range text format
                        bodyrange.Font.Bold = False
                        bodyrange.HorizontalAlignment = GetXLHorizontalAlignment(horizontalAlignment)
                        bodyrange.VerticalAlignment = GetXLVerticalAlignment(verticalAlignment)
                    Catch
                        If bodyrange.Worksheet.ProtectContents Then
                            setNumberFormat = False
                        Else
                            Throw
                        End If
                    End Try
                End If
            Next
        End Sub

        Private Sub SetRangeColumnWidths(target As Interfaces.Excel.IRange)

            For ColCounter As Integer = 0 To ResultColumns.Count - 1
                Dim selectItem As SelectItem = ResultColumns(ColCounter)

                Dim range As Interfaces.Excel.IRange = target.Cells(1, ColCounter + 1)

                Dim displayWidth As Double = selectItem.Column.DisplayWidth

                If displayWidth > 0 Then
                    'set the column width to the size specified
                    Try
                        range.EntireColumn.ColumnWidth = displayWidth
                    Catch
                    End Try

                Else
                    Try
                        'set the column width to fit the longest text
                        range.EntireColumn.AutoFit()
                    Catch
                        ' Protection is checked on DestinationRange's sheet; both callers pass
                        ' DestinationRange as target, so this is the same sheet.
                        If Not DestinationRange.Worksheet.ProtectContents Then
                            Throw
                        End If
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' This method resets all the cells of the table when deleting a table
        ''' </summary>
        Public Overrides Sub Clear()
            ' With no result the base class clears; otherwise only cells the smaller new result no
            ' longer covers are cleared. The format resets below run in both cases.
            If ExecutionResult Is Nothing Then
                MyBase.Clear()
            Else
                ' Names of the columns present in the result; a table column whose definition name
                ' is missing from it is not cleared.
                Dim column = From item As Object In ExecutionResult.Columns
                             Select DirectCast(item, Data.DataColumn).ColumnName

                Dim firstRow As Integer = DestinationRange.RowFirst
                Dim lastRow As Integer = DestinationRange.RowLast
                Dim firstColumn As Integer = DestinationRange.ColumnFirst

                ' Negative differences mean the result is smaller than the range now on the sheet;
                ' when neither is negative, nothing is cleared in this branch.
                Dim rowDifference As Integer = ExecutionResult.Rows.Count - DestinationRange.RowCount
                Dim columnDifference As Integer = ExecutionResult.Columns.Count - DestinationRange.ColumnCount

                If rowDifference < 0 OrElse columnDifference < 0 Then
                    ' Loops over the definition's columns and indexes ResultColumns at the same
                    ' position, so the two lists must line up.
                    For i As Integer = 0 To Me.Table.Columns.Count - 1
                        If column.Contains(ResultColumns(i).Column.Name) Then
                            Dim destRange As Interfaces.Excel.IRange = Nothing
                            ' Both dimensions smaller: the whole height of column i is cleared.
                            If rowDifference < 0 And columnDifference < 0 Then
                                destRange = DestinationRange.Worksheet.Range(firstRow, lastRow, firstColumn + i, firstColumn + i)
                            ElseIf rowDifference < 0 Then
                                ' Only rows smaller: a range on rows 10 to 19 with a 7-row result
                                ' gives -3, so rows 16 to 19 are cleared. With an empty result the
                                ' difference is -10, the computed row 9 lies above the range, and
                                ' the whole column from row 10 is cleared instead.
                                Dim lastRowNumber As Integer = lastRow - Math.Abs(rowDifference)
                                If DestinationRange.RowCount = Math.Abs(rowDifference) Then lastRowNumber = firstRow
                                destRange = DestinationRange.Worksheet.Range(lastRowNumber, lastRow, firstColumn + i, firstColumn + i)
                            ElseIf columnDifference < 0 Then
                                ' Only columns smaller: trailing columns are cleared; with 5
                                ' definition columns and a difference of -2, positions 2, 3 and 4
                                ' qualify.
                                If i >= Me.Table.Columns.Count - 1 - Math.Abs(columnDifference) Then
                                    destRange = DestinationRange.Worksheet.Range(firstRow, lastRow, firstColumn + i, firstColumn + i)
                                End If
                            End If
                            If destRange IsNot Nothing Then ClearCells(destRange)
                        End If
                    Next
                End If
            End If

            ' Read once for every reset below: on a protected sheet each failure is ignored,
            ' otherwise it is rethrown.
            Dim isProtected As Boolean = DestinationRange.Worksheet.ProtectContents

            ' reset the alignment of the table data cells

            Try
                DestinationRange.HorizontalAlignment = Interfaces.Excel.xlHAlign.xlHAlignGeneral
                DestinationRange.VerticalAlignment = Interfaces.Excel.xlVAlign.xlVAlignBottom
            Catch
                If Not isProtected Then Throw
            End Try
            ' General replaces the body number formats; the last argument is whether the sheet is
            ' unprotected.
            IRange_TrySetNumberFormatX.TrySetNumberFormatX(DestinationRange, "General", Not isProtected)

            Try
                ' Removes the bold and bottom border that SetHeaderFormats puts on the first row;
                ' it runs whether or not headers were shown.
                Dim row As Interfaces.Excel.IRange = DestinationRange.Rows(1)
                row.Borders(Interfaces.Excel.xlBordersIndex.xlEdgeBottom).LineStyle = Interfaces.Excel.xlLineStyle.xlLineStyleNone
                row.Font.Bold = False
            Catch
                If Not isProtected Then Throw
            End Try


            ' Removes the footer's bold and top border from the last row when the definition has
            ' column footers.
            If Me.Table IsNot Nothing Then
                ' set table footer cell format
                If Table.HasColumnFooters Then

                    Try
                        Dim footerRow As Interfaces.Excel.IRange = DestinationRange.Rows(DestinationRange.RowCount)
                        footerRow.Borders(Interfaces.Excel.xlBordersIndex.xlEdgeTop).LineStyle = Interfaces.Excel.xlLineStyle.xlLineStyleNone
                        footerRow.Font.Bold = False
                    Catch
                        If Not isProtected Then Throw
                    End Try


                End If
            End If
        End Sub

        ''' <summary>
        ''' Refresh path for a table already on the sheet. Only the size check of
        ''' ValidateDestination runs, so a result too large for the sheet fails with an
        ''' InsightException naming the table before anything changes.
        ''' </summary>
        Private Function UpdateTable(ByVal tableId As String, ByVal result As Data.DataTable) As Interfaces.Excel.IRange
            ValidateDestination(False)

            Dim tableListObject As Interfaces.Excel.IListObject

            ' The list object is found by the name ApplyListObject gave it on the
            ' active sheet. SingleOrDefault gives Nothing when none matches and throws if several
            ' do.
            tableListObject = (From item In ExcelProviders.Application.ActiveSheet.ListObjects Where item.Name = Global.Fenmetia.Insight.NameManager.XDIFPrefix & tableId).SingleOrDefault

            ' Unlist converts the list object back to a plain range before the region is read and
            ' rewritten; when no list object carries the name, the step is skipped.
            If tableListObject IsNot Nothing Then tableListObject.Unlist()

            Dim currentRange As Interfaces.Excel.IRange
            ' Taken before Clear runs, so it describes the old layout that ResizeRange then
            ' adjusts to the new result.
            currentRange = CurrentRegionX(DestinationRange, ObjectType, AboveLeftCells, BelowRightCells, InsertColumnHeaders)

            Dim footerNeeded As Boolean = Me.FooterRequired()
            ' State Manager
            Dim state As New ExcelStateManager
            Try
                'clear existing data, otherwise old results left behind will be included in totals.
                Me.Clear()

                ' Delete all columns and rows that are not part of the table expansion
                Dim mode As UpdateMode
                ' A protected sheet gets Overwrite mode and an unprotected one the shifting mode;
                ' ResizeRange receives whichever is chosen.
                If ExcelProviders.Application.ActiveSheet.ProtectContents Then
                    mode = UpdateMode.Overwrite
                Else
                    mode = UpdateMode.ShiftUpDownLeftRight
                End If
                Dim columnCount As Integer
                If Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                    columnCount = result.Columns.Count
                Else
                    columnCount = Me.Table.Columns.Count
                End If

                ' rowDifference is used below both to extend currentRange in shifting mode and to
                ' decide whether formulas are copied.
                Dim rowDifference = ResizeRange(currentRange, result, Me.InsertColumnHeaders,
                                                                footerNeeded, Me.ObjectType, mode,
                                                                columnCount, 0, False)

                ' the current region is 1 row less than it should be because this
                ' delete command would have shifted the lowerleft point up only 1
                ' and excel also messes this up by always selecting the last row of
                ' a list object even when the delete is not removing it
                If mode = UpdateMode.ShiftUpDownLeftRight Then
                    currentRange = currentRange.Worksheet.Range(currentRange.RowFirst, currentRange.RowLast + rowDifference, currentRange.ColumnFirst, currentRange.ColumnLast)
                End If

                ' First clear the existing range
                Me.CreateTableListPlaceholder(DestinationRange, Me.Table.ShowEmptyText, Me.InsertColumnHeaders)

                ' Ensure normally hidden column placeholders are displayed
                If InsertColumnHeaders OrElse footerNeeded OrElse result.Rows.Count > 0 Then
                    ' Unlike InsertTable, the fill is skipped outright when there is nothing to
                    ' write, so an empty result with no header or footer can't set the error flag.
                    If Not Me.FillRange(result, Me.InsertColumnHeaders, footerNeeded) Then
                        Me.RefreshErrorsoccurred = True
                    End If
                End If

                If Me.AutoFormat Then
                    Me.SetRangeColumnWidths(DestinationRange)
                    Me.SetFormats(DestinationRange, Me.InsertColumnHeaders, footerNeeded)
                End If

                ' Formulas are copied only when rowDifference is not negative and at least one of
                ' the neighbouring-cell settings is not -1; startRow 2 skips the header row.
                If rowDifference >= 0 AndAlso (Me.BelowRightCells <> -1 OrElse Me.AboveLeftCells <> -1) Then

                    Dim startRow = 1
                    If InsertColumnHeaders Then startRow = 2

                    CopyFormulas(currentRange, DestinationRange, startRow, ObjectType, Nothing)
                End If

            Catch ex As InsightException
                Throw
            Catch
                If DestinationRange.Worksheet.ProtectContents Then
                    Me.RefreshErrorsoccurred = True
                Else
                    Throw
                End If
            Finally
                If CorruptedState = False Then
                    state.RestoreState()
                End If
            End Try
            Return DestinationRange
        End Function

        ''' <summary>
        ''' The first data cell is the top-left cell, or the one below it when there is a header
        ''' row. With ShowEmptyText the text Empty Table is written there; otherwise that cell and
        ''' the range's bottom-right cell are cleared.
        ''' </summary>
        Private Sub CreateTableListPlaceholder(ByVal range As Interfaces.Excel.IRange, ByVal showEmptyText As Boolean, ByVal hasHeader As Boolean)

            Dim dataCell As Interfaces.Excel.IRange = range.Cells(1, -1)
            If hasHeader Then
                dataCell = range.Cells(1, -1).Offset(1, 0)
            End If
            Dim lastCell As Interfaces.Excel.IRange = range.Cells(range.RowCount, range.ColumnCount)

            If showEmptyText Then
                dataCell.TrySetValueX("Empty Table")
            Else
                dataCell.TryClearX(Integer.MaxValue, True)
                lastCell.TryClearX(Integer.MaxValue, True)
            End If
        End Sub

        ''' <summary>
        ''' Stores three options as worksheet names keyed by UniqueId alongside what the base class
        ''' saves; Delete reads the column-header setting back through
        ''' NameManager.GetShowColumnHeaders.
        ''' </summary>
        Public Overrides Sub SaveOptions(worksheet As Interfaces.Excel.IWorksheet, options As ArgumentsDialogOptions)
            MyBase.SaveOptions(worksheet, options)

            Dim worksheetNames As Interfaces.Excel.INames
            worksheetNames = worksheet.Names

            worksheetNames.Add(NameManager.ApplyDefaultTableStyleName(UniqueId), options.ApplyDefaultTableStyle, ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            worksheetNames.Add(NameManager.ShowColumnHeaders(UniqueId), options.ShowColumnHeaders, ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            worksheetNames.Add(NameManager.AutoFormat(UniqueId), options.AutoFormat, ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Kept as a name on the destination sheet; CompareColumnHashCodes reads it back through
        ''' NameManager.
        ''' </summary>
        Public Sub SaveColumnHashCode(columnHashCode As Integer)

            DestinationRange.Worksheet.Names.Add(NameManager.ColumnHashCodeName(UniqueId), columnHashCode, ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Works out the full table size from the result and definition and turns a failure to form
        ''' that range, reported as a COMException or ArgumentException, into an InsightException;
        ''' only when inserting is the range then passed to the base check.
        ''' </summary>
        Public Sub ValidateDestination(isInserting As Boolean)
            Dim tableRange As Interfaces.Excel.IRange = Nothing

            Dim lastCell As Interfaces.Excel.IRange = Nothing
            Dim rowCount As Integer
            Dim columnCount As Integer

            Try
                ' A result with more than one row takes its row count, plus one for footers, while
                ' zero or one row keeps 1 with no footer row; 10 rows with footers and headers
                ' gives 10, 11, then 12.
                rowCount = 1
                If ExecutionResult IsNot Nothing Then
                    If ExecutionResult.Rows.Count > 1 Then
                        rowCount = ExecutionResult.Rows.Count
                        If Me.Table.HasColumnFooters = True Then rowCount += 1
                    End If
                    If Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                        columnCount = ExecutionResult.Columns.Count
                    End If
                ElseIf Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                    columnCount = 1
                End If
                If InsertColumnHeaders = True Then
                    'rowCount is the last row of the table
                    'add a row for the header.
                    rowCount += 1
                    ' A header on a one-row table with footers reserves a third row: 1 becomes 2,
                    ' then 3.
                    If rowCount < 3 AndAlso Me.Table.HasColumnFooters = True Then
                        rowCount += 1
                    End If
                End If
                If Not Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                    ' The definition's count replaces any result-based one; an empty definition
                    ' throws an InvalidOperationException, which the catches below do not convert.
                    columnCount = Me.Table.Columns.Length
                    If columnCount <= 0 Then
                        Throw New InvalidOperationException(
                            String.Format("The table '{0}' has no columns are defined", XDIFObject.Description))
                    End If
                End If
                ' Forming the bottom-right cell is the size check: a range past the sheet's edge
                ' fails here.
                lastCell = StartingCell.Worksheet.Range(StartingCell.RowFirst + rowCount - 1, StartingCell.ColumnFirst + columnCount - 1)
                tableRange = StartingCell.Worksheet.Range(StartingCell, lastCell)
            Catch ex As System.Runtime.InteropServices.COMException
                If isInserting Then
                    Throw New Configuration.InsightException("You cannot insert this table as it is too large to fit in the worksheet.")
                Else
                    Throw New Configuration.InsightException(String.Format("The table '{0}' failed whilst inserting results: The resulting table is too large to fit in the worksheet.", Me.XDIFObject.Description))
                End If
            Catch ex As ArgumentException
                If isInserting Then
                    Throw New Configuration.InsightException("You cannot insert this table as it is too large to fit in the worksheet.")
                Else
                    Throw New Configuration.InsightException(String.Format("The table '{0}' failed whilst inserting results: The resulting table is too large to fit in the worksheet.", Me.XDIFObject.Description))
                End If
            End Try

            If isInserting Then
                MyBase.ValidateDestination(tableRange)
            End If
            Return
        End Sub

        ''' <summary>
        ''' A stored value of -1 means no code has been saved yet, so the current one is saved;
        ''' after that, any change in the result's column names or their order makes the table
        ''' refuse to update.
        ''' </summary>
        Public Sub CompareColumnHashCodes()
            Dim manager As New NameManager(UniqueId, Application)
            Dim actualHashCode As Integer = Me.GetColumnHashCode()
            Dim worksheet As Interfaces.Excel.IWorksheet = manager.Worksheet
            Dim expectedHashCode As Integer = manager.GetColumnHashCode()

            If expectedHashCode = -1 Then
                SaveColumnHashCode(actualHashCode)
            ElseIf actualHashCode <> expectedHashCode Then
                Throw New Exception("Unable to update table '" & XDIFObject.Description & "' on '" & worksheet.Name & "' because its definition has changed.  Please remove and re-insert the table.")
            End If
        End Sub

        ''' <summary>
        ''' Joins the result's column names in order with no separator and hashes the text with
        ''' String.GetHashCode, so lists that join to the same text, such as A,BC and AB,C, give
        ''' equal codes.
        ''' </summary>
        Public Function GetColumnHashCode() As Integer
            Dim hashCodeText As String = ""
            For Each column As Data.DataColumn In ExecutionResult.Columns
                hashCodeText &= column.ColumnName
            Next
            Return hashCodeText.GetHashCode()
        End Function

        ''' <summary>
        ''' Passes the result, definition, header setting, auto-generate flag and footer need to the
        ''' shared DataObject.CreateShape, which returns the range the table will occupy.
        ''' </summary>
        Protected Function CreateShape(startingCell As Interfaces.Excel.IRange) As Interfaces.Excel.IRange

            Dim autoGenerateColumns = Configuration.XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject)
            Dim footerNeeded As Boolean = Me.FooterRequired()
            Return DataObject.CreateShape(startingCell, ExecutionResult, XDIFObject, ObjectType, InsertColumnHeaders, autoGenerateColumns, footerNeeded)
        End Function

        ''' <summary>
        ''' Runs with Excel set to manual through the state manager, restored in the outer Finally.
        ''' The list object is removed first, InsertColumnHeaders is reloaded from the stored name,
        ''' and the object's names are deleted in an inner Finally even if clearing throws. Returns
        ''' True whenever no exception escapes.
        ''' </summary>
        Public Overrides Function Delete(worksheet As Interfaces.Excel.IWorksheet, Optional clearData As Boolean = True) As Boolean

            Dim app As Interfaces.Excel.IApplication = worksheet.Application

            'create excel state manager object to suppress excel functionality
            Dim state As New ExcelStateManager
            Try
                state.SetToManual()

                RemoveAssociatedListObjects()

                Try
                    Me.InsertColumnHeaders = NameManager.GetShowColumnHeaders(Me.UniqueId, app)

                    'define the clear object
                    If clearData Then
                        Me.Clear()
                    End If
                    Dim errorMessage As String = "An error occurred removing the {0} '{1}' - {2} "

                    ' Reports the error flag with a message rather than an exception, so the names
                    ' are still deleted and the delete completes.
                    If Me.RefreshErrorsoccurred Then
                        InsightMsgBox.Show(String.Format(errorMessage, Configuration.XDIFObjectBase_GetTypeDescription.GetTypeDescription(XDIFObject), XDIFObject.Description, "could not clear the value for at least one cell. "))
                    End If

                Finally
                    'Delete object names
                    Call NameManager.DeleteObjectNames(Me.UniqueId, Me.Application)
                End Try

            Finally
                'Restore excel application state
                state.RestoreState()
            End Try

            Return True
        End Function
    End Class
End Namespace
