Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Linq
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.ExceptionHelpers
Imports Fenmetia.Insight.Configuration.StringComparerHelper

Namespace Fenmetia.Insight
    Public MustInherit Class DataListBase

        Inherits DataObject

        Private _autoformat As Boolean?

        Private _filterItems As FilterItemCollection

        Private _hadHeaders As Boolean = False

        Private _insertColumnHeaders As Boolean?

        Private _selectedItems As SelectItemCollection

        Private _sortItems As SortItemCollection

        Private Structure FormulaValues

            Friend Values As List(Of Object)

            Friend AllNumeric As Boolean

            Friend AnyTypeMismatches As Boolean


            Public Sub New(table As Data.DataTable, selectItem As SelectItem)
                Values = New List(Of Object)()

                ' Starts true only for a valid item with at least one row. It is then ANDed with
                ' each value's type, so it ends true only if every value is numeric.
                AllNumeric = selectItem.IsValid AndAlso table.Rows.Count > 0

                ' An invalid item starts as mismatched, so its column is never given the item's
                ' data type.
                AnyTypeMismatches = Not selectItem.IsValid
            End Sub

        End Structure

        ''' <summary>
        ''' A range to move, with its first column or row, used to order the moves.
        ''' </summary>
        Public Structure IndexedRange

            Public index As Integer

            Public range As IRange

            Public Sub New(ByVal index As Integer, ByVal range As IRange)
                Me.index = index
                Me.range = range
            End Sub

        End Structure

        ''' <summary>
        ''' Keyed by range address, so the same region is never recorded twice.
        ''' </summary>
        Public Class RangeDictionary

            Inherits Dictionary(Of String, IndexedRange)

        End Class

        Private _ExecutedRequest As ExecuteListRequest

        Private _AdjacentListMoves As Integer

        Private _originalSortItems As SortItemCollection

        Private _orginalSelectItems As SelectItemCollection

        Private _RefreshMode As ListRefreshFlags


        Public MustOverride ReadOnly Property NumRowsDifference As Integer

        Protected Property ExecutedRequest() As ExecuteListRequest
            Get
                Return _ExecutedRequest
            End Get
            Set(value As ExecuteListRequest)
                _ExecutedRequest = value
            End Set
        End Property

        Protected Property AdjacentListMoves() As Integer
            Get
                Return _AdjacentListMoves
            End Get
            Set(value As Integer)
                _AdjacentListMoves = value
            End Set
        End Property

        Public Overrides ReadOnly Property ResultColumns As SelectItemCollection
            Get
                If SelectedItems.Any Then
                    Return SelectedItems
                Else
                    Return MyBase.ResultColumns
                End If
            End Get
        End Property


        Public Property AutoFormat As Boolean
            Get
                ' A new list defaults to false. An existing one reads the workbook setting once
                ' and caches it.
                If Not _autoformat.HasValue Then
                    If IsNew Then
                        _autoformat = False
                    Else
                        _autoformat = NameManager.GetAutoFormat()
                    End If
                End If

                Return _autoformat.Value
            End Get
            Friend Set(ByVal value As Boolean)
                _autoformat = value
            End Set
        End Property

        Public Overridable Shadows ReadOnly Property ExecutionResult() As Data.DataTable
            Get
                Dim result = MyBase.ExecutionResult
                ' A table whose name is the name of an ExcelConstants member marks a failed query,
                ' so callers see Nothing instead.
                If result IsNot Nothing Then
                    ' Check if the ADO Recordset had an error
                    If [Enum].IsDefined(GetType(ExcelConstants), result.ToString()) Then
                        result = Nothing
                    End If
                End If
                Return result
            End Get
        End Property

        Public Property FilterItems() As FilterItemCollection
            Get
                ' Without a connection this stays Nothing and is retried on the next read.
                If _filterItems Is Nothing AndAlso Connection IsNot Nothing Then
                    _filterItems = New FilterItemCollection(NameManager.GetFilterItems(Connection))
                End If

                Return _filterItems
            End Get
            Protected Set(ByVal value As FilterItemCollection)
                _filterItems = value
            End Set
        End Property

        Public ReadOnly Property HadHeaders() As Boolean
            Get
                Return _hadHeaders
            End Get
        End Property

        Public Property InsertColumnHeaders() As Boolean
            Get
                ' Same rule as AutoFormat: false for new lists, otherwise read once from the
                ' workbook.
                If Not _insertColumnHeaders.HasValue Then
                    If IsNew Then
                        _insertColumnHeaders = False
                    Else
                        _insertColumnHeaders = NameManager.GetShowColumnHeaders
                    End If
                End If

                Return _insertColumnHeaders.Value
            End Get
            Friend Set(ByVal value As Boolean)
                _insertColumnHeaders = value
            End Set
        End Property

        Public ReadOnly Property List() As Configuration.List
            Get
                ' The definition is looked up by the stored object name once and then cached.
                If XDIFObject Is Nothing Then
                    XDIFObject = ListManager.GetList(NameManager.GetObjectName)
                End If

                Return CType(XDIFObject, Configuration.List)
            End Get
        End Property

        Public ReadOnly Property NumColumnsDifference() As Integer
            Get
                Dim difference As Integer

                ' get the difference based on the selected columns before excel has recalculated them to the screen.

                If SelectedItems IsNot Nothing AndAlso SelectedItems.Count > 0 Then
                    Select Case ObjectType
                        Case XDIFObjectType.Table, XDIFObjectType.xmacTable
                            ' While select items exist, they decide the width, not the last query
                            ' result.
                            difference = SelectedItems.GetVisibleSelectItems().Count - DestinationRange.ColumnCount
                        Case XDIFObjectType.xdHorizontal
                            difference = SelectedItems.GetVisibleSelectItems().Count - DestinationRange.RowCount
                    End Select
                ElseIf ExecutionResult IsNot Nothing Then
                    ' only calculate after the results have been returned
                    Select Case ObjectType
                        Case XDIFObjectType.Table, XDIFObjectType.xmacTable
                            ' An empty result still takes one column or row, so the count never
                            ' drops below one.
                            difference = Math.Max(ExecutionResult.Columns.Count, 1) - DestinationRange.ColumnCount
                        Case XDIFObjectType.xdHorizontal
                            difference = Math.Max(ExecutionResult.Columns.Count, 1) - DestinationRange.RowCount
                    End Select
                End If

                Return difference
            End Get
        End Property

        Public Property SelectedItems() As SelectItemCollection
            Get
                ' Stored select items are used when there are any. Otherwise the items come from
                ' the list definition.
                If _selectedItems Is Nothing AndAlso Connection IsNot Nothing Then
                    _selectedItems = NameManager.GetSelectItems(Connection.GetDBModel)

                    If _selectedItems.Any Then
                        ' We have a valid collection, now if we have headers then load the column names from the result range
                        If HadHeaders AndAlso InsertColumnHeaders Then
                            _selectedItems.LoadColumnAliasesFromRange(DestinationRange, ObjectType)
                        End If
                    Else
                        ' not valid collection so load from XDIF
                        _selectedItems = XDIFObjectBase_GetSelectItems.GetSelectItems(XDIFObject, Connection)
                    End If
                End If

                Return _selectedItems
            End Get
            Protected Set(ByVal value As SelectItemCollection)
                ' Reading OriginalSelectItems fills it from the current items when unset, so the
                ' first assignment keeps the pre-change collection as the original.
                If OriginalSelectItems Is Nothing Then OriginalSelectItems = SelectedItems
                _selectedItems = value
            End Set

        End Property

        Public Property SortItems() As SortItemCollection
            Get
                If _sortItems Is Nothing AndAlso Connection IsNot Nothing Then
                    _sortItems = New SortItemCollection(NameManager.GetSortItems(Connection.GetDBModel))
                End If

                Return _sortItems
            End Get
            Protected Set(ByVal value As SortItemCollection)
                ' The same applies to sort items: the collection in place before the first
                ' assignment becomes the original.
                If OriginalSortItems Is Nothing Then OriginalSortItems = SortItems
                _sortItems = value
            End Set
        End Property

        Protected Property OriginalSortItems() As SortItemCollection
            Get
                If _originalSortItems Is Nothing Then
                    _originalSortItems = SortItems
                End If

                Return _originalSortItems
            End Get
            Private Set(ByVal value As SortItemCollection)
                _originalSortItems = value
            End Set
        End Property

        Protected Property OriginalSelectItems() As SelectItemCollection
            Get
                If _orginalSelectItems Is Nothing Then
                    _orginalSelectItems = SelectedItems
                End If

                Return _orginalSelectItems
            End Get
            Private Set(ByVal value As SelectItemCollection)
                _orginalSelectItems = value
            End Set
        End Property

        Protected ReadOnly Property PrimarySortColumnIndex() As Integer
            Get
                Dim ColumnIndex = 0
                ' Returns 0 when there is no sort, or when the primary sort column is not
                ' selected. The index counts hidden items.
                If SortItems.Any = True Then
                    Dim primarySortItem = SortItems.First()

                    If SelectedItems.GetByPath(primarySortItem.PathStr) IsNot Nothing Then

                        Dim selItem = SelectedItems.GetByPath(primarySortItem.PathStr)
                        ColumnIndex = SelectedItems.IndexOf(selItem)
                    End If
                End If
                Return ColumnIndex
            End Get
        End Property

        Protected ReadOnly Property VisibleSortColumnIndexes() As ICollection(Of Integer)
            Get
                Dim VisibleColumnIndexes As New List(Of Integer)
                For Each sortItem In SortItems
                    Dim selItem = SelectedItems.GetByPath(sortItem.PathStr)
                    If selItem IsNot Nothing Then
                        VisibleColumnIndexes.Add(SelectedItems.IndexOf(selItem))
                    End If
                Next
                Return VisibleColumnIndexes
            End Get
        End Property

        Protected ReadOnly Property PrimarySortOrder() As String
            Get
                ' Defaults to ascending when there are no sort items.
                Dim direction = "Asc"
                If SortItems.Any = True Then
                    Dim primarySortItem = SortItems.First()
                    direction = primarySortItem.Sort
                End If
                Return direction
            End Get
        End Property

        Protected Property RefreshMode() As ListRefreshFlags
            Get
                Return _RefreshMode
            End Get
            Set(value As ListRefreshFlags)
                _RefreshMode = value
            End Set
        End Property

#Region " Constructors "

        ' Build a new list
        Protected Sub New(ByVal startingCell As IRange, ByVal list As Configuration.List, ByVal objectType As XDIFObjectType)
            MyBase.New(startingCell)

            RefreshMode = ListRefreshFlags.NotSet
            Me.ObjectType = objectType

            XDIFObject = list
            DestinationRange = startingCell
            ' Rejects a whole-sheet selection before the list is marked new.
            ValidateDestination()
            IsNew = True
        End Sub

        ' Read an object from the name collection
        Protected Sub New(ByVal uniqueId As String, application As IApplication)
            MyBase.New(uniqueId, application)
            RefreshMode = ListRefreshFlags.NotSet

            DestinationRange = NameManager.GetDestinationRange(uniqueId, application, False)
            StartingCell = DestinationRange.Cells(1)

            ' Holds the header setting stored when the list was read. Later changes to
            ' InsertColumnHeaders do not alter it.
            _hadHeaders = InsertColumnHeaders

            ' only need to refresh pending changes if a list object has already been inserted.
            If XDIFObject IsNot Nothing Then
                ' Runs after StartingCell is taken from the stored range. Only the destination is
                ' resized to the selected items.
                DestinationRange = NameManager.GetDestinationRange(SelectedItems)
            End If
        End Sub

        ''' <summary>
        ''' Read from NameManager but allow fixing the DestinationRange
        ''' </summary>
        ''' <param name="uniqueId"></param>
        ''' <param name="fixDestinationRange">If this is TRUE, then the DestinationRange will be based on the current
        ''' selected items - this should be True before doing things like a list refresh and False for Details etc.
        ''' if the SheetCodeNames are not stored correctly in the _Settings infomation</param>
        Protected Sub New(uniqueId As String, application As IApplication, fixDestinationRange As Boolean)
            MyBase.New(uniqueId, application)
            RefreshMode = ListRefreshFlags.NotSet

            DestinationRange = NameManager.GetDestinationRange(uniqueId, application, False)
            StartingCell = DestinationRange.Cells(1)

            _hadHeaders = InsertColumnHeaders

            ' only need to refresh pending changes if a list object has already been inserted.
            If fixDestinationRange Then
                ' The caller decides whether the destination is resized from the selected items.
                ' StartingCell always comes from the stored range.
                DestinationRange = NameManager.GetDestinationRange(SelectedItems)
            End If
        End Sub

#End Region

#Region " Build And Save "

        Public Overridable Sub BuildAndSave(options As ArgumentsDialogOptions)
            If options Is Nothing Then Throw New ArgumentNullException("options")

            ' Fills missing ranges only. SaveDefinition later overwrites them all against the
            ' built destination.
            UpdateSelectItemRanges(False)
            SaveOptionsAndUserValues(Worksheet, options)

            ' A new list has no neighbours recorded relative to it yet, so nothing is moved.
            If IsNew Then
                Build()
                SaveDefinition()
                SaveUserDefinedName(options.UserDefinedName)
                IsNew = False
            Else
                Dim listDirection As xlDirection
                Dim rangeDictionary = New RangeDictionary
                ' Neighbours must be found before Build, while the destination range still has its
                ' old size.
                GetAdjacentListInformation(listDirection, rangeDictionary)

                ' Move other lists and other dynamic content to the right/bottom so we don't over-write
                If AdjacentListMoves > 0 Then Move(rangeDictionary, listDirection, AdjacentListMoves)
                ' Positive moves happen before Build so the growing list does not overwrite
                ' neighbours. Negative moves happen after, into the space the list gave up.
                Build()
                SaveDefinition()
                SaveUserDefinedName(options.UserDefinedName)
                ' Move other lists and other dynamic content back to their original location
                If AdjacentListMoves < 0 Then Move(rangeDictionary, listDirection, AdjacentListMoves)
            End If

        End Sub

#End Region

#Region " Execute "

        ''' <summary>
        ''' The autofilter is switched off before the cells are cleared.
        ''' </summary>
        Public Overrides Sub Clear()
            If HasFiltering() Then
                DestinationRange.Worksheet.AutoFilterMode = False
            End If
            ClearCells(DestinationRange, AutoFormat)
        End Sub

        Protected Overrides Sub ClearCells(ByVal range As IRange)
            ClearCells(range, AutoFormat)
        End Sub

        Public Overrides Sub ExecuteQuery(ByVal selectItems As SelectItemCollection,
              ByVal sortItems As SortItemCollection,
              ByVal filterDefintions As FilterItemCollection)

            ' Save or delete options in the workbook
            Dim options = New ArgumentsDialogOptions(ObjectType, XDIFObject, False)
            options.LoadFromWorkbook(NameManager)

            ExecuteQuery(selectItems, sortItems, filterDefintions, options)
        End Sub

        Public Overloads Sub ExecuteQuery(ByVal selectItems As SelectItemCollection,
                                          ByVal sortItems As SortItemCollection,
                                          ByVal filterDefintions As FilterItemCollection,
                                          ByVal options As ArgumentsDialogOptions)

            If sortItems IsNot Nothing Then
                ' Remove sort items that have been deselected this can occur
                ' when using distinct values
                If options.DistinctValues Then

                    ' Loop backwards so as not to mess things up when removing items from the collection
                    For i = sortItems.Count - 1 To 0 Step -1
                        Dim sortItem = sortItems(i)
                        Dim comparer = New QueryItemComparer(True, Connection.DataProvider.CaseSensitive, False)
                        ' With distinct values, sort items no longer in the selected columns are
                        ' removed from the caller's collection.
                        If Not SelectedItems.Contains(sortItem, comparer) Then
                            sortItems.RemoveAt(i)
                        End If
                    Next
                End If
            End If

            ' Runs when there is result query text, a non-empty select list, or query data.
            ' Otherwise the previous result stays in place.
            If XDIFObject.ResultQueryText IsNot Nothing OrElse (selectItems IsNot Nothing AndAlso selectItems.Count > 0 OrElse XDIFObject.QueryData IsNot Nothing) Then

                If Connection Is Nothing Then
                    Throw New InsightException(
                    String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "List_Does_Not_Have_Valid_Connection"),
                                  If(String.IsNullOrWhiteSpace(UserDefinedName), XDIFObject.DisplayName, UserDefinedName)))
                End If

                Dim request = New ExecuteListRequest(List, Arguments, Connection, selectItems, sortItems, filterDefintions, options)
                _executionResult = Globals.DataEngine.GetDataTable(request)
                ExecutedRequest = request
            End If
        End Sub

        Private Overloads Sub ValidateDestination()
            If DestinationRange.ColumnLast = IWorksheet_MaxRowsAndCols.MaxColIndex(Worksheet) _
               AndAlso DestinationRange.RowLast = IWorksheet_MaxRowsAndCols.MaxRowIndex(Worksheet) Then
                Throw New InsightException("Entire worksheet selected: please select a single cell or range of cells to insert list into.")
            End If
            ValidateDestination(DestinationRange)
        End Sub

        ''' <summary>
        ''' Get a DataTable with the columns in the right order for insertion into the associated DestinationRange.  This will
        ''' also include 'Skipped' columns
        ''' </summary>
        Public Function GetDataTableToInsert() As Data.DataTable
            ' Both the result and the request come from ExecuteQuery, so calling this earlier
            ' throws.
            If ExecutionResult Is Nothing OrElse ExecutedRequest Is Nothing Then
                Throw New InvalidOperationException("GetDataTableToInsert called before ExecuteQuery")
            End If
            Return GetDataTableToInsert(ExecutionResult, ExecutedRequest.RuntimeParameters, Me.ObjectType, Me.SelectedItems, Connection)
        End Function

        Protected Function GetChangedSelectItemIndexes() As ILookup(Of Boolean, Integer)
            Dim comparer As New QueryItemComparer

            ' True holds the changed positions. Positions beyond the end of either list count as
            ' changed. Example: 3 original items and 5 selected items puts 3 and 4 under True.
            Return Enumerable.Range(0, Math.Max(OriginalSelectItems.Count, SelectedItems.Count)).ToLookup(
                Function(i) i > SelectedItems.Count - 1 OrElse
                            i > OriginalSelectItems.Count - 1 OrElse
                            Not comparer.Equals(OriginalSelectItems(i), SelectedItems(i)))

        End Function

        ''' <summary>
        ''' Set the DataType of the selectItem argument as determined by underlying datatypes of the columns it references.
        ''' Also when selectItems refer to native date columns, 
        ''' these will be inserted as either numbers or dates depending on the datatypes of the columns the selectItem
        ''' referes to.
        ''' </summary>
        ''' <param name="item"></param>
        ''' <param name="table"></param>
        ''' <param name="selectedItems"></param>
        ''' <param name="convertDatesToNumbers"></param>
        ''' <remarks>Currently this is designed only to work by setting the datatype and formatstring of SelectItems
        ''' with functions as formulas</remarks>
        Private Shared Sub SetSelectItemtDataType(ByVal item As SelectItem, ByVal table As Data.DataTable, selectedItems As SelectItemCollection, convertDatesToNumbers As Boolean)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            If table Is Nothing Then Throw New ArgumentNullException("table")
            If selectedItems Is Nothing Then Throw New ArgumentNullException("selectedItems")
            If Not item.IsFunction Then Throw New ArgumentException("SetSelectItemtDataType should only be called for function select items", "item")

            Dim columnAliases As New List(Of String)
            Dim index = item.Formula.IndexOf("{")


            If item.IsAggregate Then
                ' Aggregates other than Count are treated as numbers
                If item.Group.Equals(ColumnAggregate.Count.ToString, StringComparison.Ordinal) Then
                    ' the data type is determined below
                Else
                    item.Column.SetDataType(DataType.xlNumber)
                    Return
                End If
            End If

            ' the following code is highly unlikely to be triggered by an aggregate column!
            If index >= 0 Then
                ' Each pass takes the text between one "{" and the next "}" as a column alias.
                ' "{Qty}*{Price}" gives "Qty" and "Price". An opening brace with no closing brace
                ' after it ends the scan.
                Dim lastIndex = item.Formula.IndexOf("}", index)
                While index >= 0 AndAlso lastIndex >= index
                    index = index + 1
                    columnAliases.Add(item.Formula.Substring(index, lastIndex - index))
                    index = item.Formula.IndexOf("{", lastIndex)
                    If index >= 0 Then
                        lastIndex = item.Formula.IndexOf("}", index)
                    Else
                        lastIndex = -1
                    End If

                End While

                Dim columns As New Dictionary(Of DataColumn, SelectItem)
                For Each columnAlias In columnAliases
                    Dim selectedItem = selectedItems.GetByColumnAlias(columnAlias)
                    ' SingleOrDefault throws if two result columns share the alias. An alias with
                    ' no matching result column is ignored.
                    Dim column = (From dc As DataColumn In table.Columns
                                 Where dc.ColumnName = columnAlias).SingleOrDefault

                    If column IsNot Nothing Then
                        ' Keyed by result column, so a column referenced twice in the formula is
                        ' counted once.
                        columns(column) = selectedItem
                    End If

                Next

                If columns.Any Then
                    Dim dt = DataType.xlVariant
                    Dim format = String.Empty
                    Dim dts = (From s In columns.Values Select s.Column.DataType).Distinct
                    ' A type is adopted only when every referenced column agrees on it and it is
                    ' not boolean. Mixed or boolean inputs stay variant and go to the row scan
                    ' below.
                    If dts.Count = 1 AndAlso dts.Single <> DataType.xlBoolean Then
                        dt = dts.Single
                    End If

                    Dim formats = (From s In columns.Values Select s.Column.FormatString).Distinct
                    If formats.Count = 1 Then
                        format = formats.Single
                    End If

                    ' we have a datatype and optional format string - only do something if dt is xlVariant or xlText
                    If dt = DataType.xlVariant OrElse dt = DataType.xlText Then
                        ' Only variant or text results are refined by looking at the actual
                        ' values. Other agreed types are kept as they are.
                        Dim hasDateTimeValue = False
                        Dim hasNumericValue = False
                        Dim hasValue = False

                        For Each row As DataRow In table.Rows
                            For Each dc As DataColumn In columns.Keys
                                Dim val = row(dc)

                                ' The scan stops at the first value that is neither date, number
                                ' nor DBNull, and treats the result as text. It also stops once
                                ' both dates and numbers have been seen.
                                If TypeOf val Is Date Then
                                    hasDateTimeValue = True
                                ElseIf Type_IsNumeric.IsNumericType(val.GetType) Then
                                    ' note that val could be a numeric type without IsNumeric returning true
                                    hasNumericValue = True
                                ElseIf Not TypeOf val Is DBNull Then
                                    hasValue = True
                                    GoTo exitwhile
                                End If
                                If hasDateTimeValue And hasNumericValue Then
                                    ' If we have dates and numbers then set the hasValue as we can't determine what the datatype should be
                                    hasValue = True
                                    GoTo exitwhile
                                End If
                            Next
                        Next
exitwhile:
                        ' If it is not a mish-mash of types always set to a date if we have a date
                        If Not hasValue Then
                            ' Examples: only dates and blanks gives a date, or a number when dates
                            ' are converted. Only numbers and blanks gives a number. All blanks
                            ' leaves the type unchanged.
                            If hasDateTimeValue Then
                                dt = If(convertDatesToNumbers, DataType.xlNumber, DataType.xlDateTime)
                            ElseIf hasNumericValue Then
                                dt = DataType.xlNumber
                            End If
                        End If
                    ElseIf convertDatesToNumbers And {DataType.xlDateTime, DataType.xlDuration}.Contains(dt) Then
                        ' always convert date and times to numbers as per convertDatesToNumbers
                        dt = DataType.xlNumber
                    End If

                    If dt <> DataType.xlVariant Then

                        ' A format string already on the item is kept. Otherwise the shared format
                        ' of the referenced columns is used, or a default for the data type.
                        If String.IsNullOrEmpty(item.Column.FormatString) Then
                            If String.IsNullOrEmpty(format) Then
                                item.Column.SetFormatString(dt)
                            Else
                                item.Column.SetFormatString(format)
                            End If
                        End If
                        item.Column.SetDataType(dt)
                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Get the values for a selectItem which is a function (i.e. Formula property is set).
        ''' </summary>
        ''' <param name="selectItem"></param>
        ''' <param name="table"></param>
        ''' <param name="parameters"></param>
        ''' <param name="formatString"></param>
        ''' <param name="previousFormulaValues"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function GetResolvedFormulaValues(selectItem As SelectItem, table As Data.DataTable,
                                                         parameters As ParameterCollection,
                                                         formatString As String,
                                                         previousFormulaValues As IDictionary(Of SelectItem, FormulaValues)
                                                         ) As FormulaValues

            Dim formulaValues As New FormulaValues(table, selectItem)

            ' Counts rows, not columns. It picks this row's value out of each earlier formula
            ' column.
            Dim columnIndex As Integer = 0

            For Each row As DataRow In table.Rows
                Dim pendingValue As Object
                If Not selectItem.IsValid Then
                    pendingValue = "#REF!"
                Else
                    ' DBNull becomes 0.0 for number items and an empty string otherwise, so the
                    ' evaluated expression always receives a value.
                    Dim rowValues = ReplaceDBNULL(row.ItemArray, selectItem.Column.DataType)

                    For Each formulaValue In previousFormulaValues
                        ' Results of formula columns already evaluated are appended after the
                        ' row's own values. This lets the index-based format string refer to
                        ' earlier formula columns.
                        rowValues.Add(formulaValue.Value.Values(columnIndex))
                    Next

                    Dim resolvedFormatString = FormatStringManager.ResolveIndexBasedFormatString(formatString,
                                                                                                 rowValues,
                                                                                                 parameters,
                                                                                                 selectItem.Column.DataType)

                    ' The resolved string is evaluated as a spreadsheet expression. Error results
                    ' are turned into their displayable form just below.
                    pendingValue = ExcelProviders.SpreadsheetGearApplication.Evaluate(resolvedFormatString)
                    If UserValuesManager.IsError(pendingValue, False) Then pendingValue = UserValuesManager.ResolveError(pendingValue)

                    ' We can only save values to the worksheet that are of the same type and as a date or number
                    ' everything else is a string.

                    Select Case selectItem.Column.DataType
                        Case DataType.xlDateTime, DataType.xlDuration
                            pendingValue = DataTypeConvertor.Convert(pendingValue, selectItem.Column.DataType)

                            ' An empty result is stored as DBNull, so the cell is left blank
                            ' rather than holding an empty string in a date column.
                            If pendingValue Is Nothing OrElse pendingValue.Equals(String.Empty) Then
                                pendingValue = DBNull.Value
                            ElseIf TypeOf (pendingValue) Is DateTime Then
                                ' Check datetime is a valid date
                                ' Do nothing
                            Else
                                ' Only the first failing row is logged. Every failing row still
                                ' gets "#VALUE!".
                                If Not formulaValues.AnyTypeMismatches Then
                                    formulaValues.AnyTypeMismatches = True
                                    ' log the first exception encountered for this calculated column.
                                    Trace.WriteLine(
                                        String.Format("Error resolving formula '{0}' to data type date.",
                                                      selectItem.Formula),
                                        "Error")
                                End If
                                pendingValue = "#VALUE!"
                            End If

                        Case DataType.xlNumber, DataType.xlCurrency

                            If Not formulaValues.AnyTypeMismatches Then
                                If selectItem.Column.DataType = DataType.xlNumber AndAlso (pendingValue Is Nothing Or pendingValue Is String.Empty) Then
                                    ' Should also check that no previous value was != DBNull, but this is an edge case where this column starts
                                    ' with blank numerics and then inserts formulas.  Doing it this way ensures we notice the change from empty cells
                                    ' at the formula insertion point
                                    If selectItem.Column.FormatString = DBColumn.GetFomatString(DataType.xlDateTime) OrElse
                                       selectItem.Column.FormatString = DBColumn.GetFomatString(DataType.xlDuration) Then
                                        pendingValue = DBNull.Value
                                        Exit Select
                                    End If
                                End If

                                ' log the first formula that won’t convert
                                formulaValues.AnyTypeMismatches = Not DataTypeConvertor.ConvertValidate(pendingValue, selectItem.Column.DataType)
                                If formulaValues.AnyTypeMismatches Then ' The convertvalidate call just populated AnyTypeMismatches
                                    ' log the first exception encountered for this calculated column.
                                    Trace.WriteLine(String.Format("Error resolving formula '{0}' to data type {1}",
                                                                  selectItem.Formula,
                                                                  selectItem.Column.DataType.ToString),
                                                    "Error")
                                End If
                            End If
                    End Select

                End If
                ' Invalid select items produce "#REF!" on every row.
                formulaValues.Values.Add(pendingValue)

                ' A single non-numeric value, or an empty table, leaves AllNumeric false. The
                ' column is then not forced to Double.
                formulaValues.AllNumeric = formulaValues.AllNumeric AndAlso Type_IsNumeric.IsNumericType(pendingValue.GetType)

                columnIndex = columnIndex + 1

            Next

            ' A date column with any mismatch will not be given a date type, so parseable dates
            ' are stored as text in the default date format. Values that do not parse are left as
            ' they are.
            If {DataType.xlDateTime, DataType.xlDuration}.Contains(selectItem.Column.DataType) _
                 AndAlso formulaValues.AnyTypeMismatches Then

                ' Iterate through the array like this to avoid 'Collection was modified..' error that would occur due to iterating through a
                ' collection and reassigning values to existing elements therein.
                For i = 0 To formulaValues.Values.Count - 1
                    Dim d As DateTime
                    If DateTime.TryParse(Convert.ToString(formulaValues.Values.Item(i)), d) Then
                        formulaValues.Values.Item(i) = d.ToString(ExcelHelpers.GetDefaultDateFormat)
                    End If

                Next
            End If

            Return formulaValues
        End Function

        Private Shared Function ReplaceDBNULL(itemArray() As Object, selectItemDataType As DataType) As List(Of Object)
            Return (From i In itemArray
                                       Select If(i Is DBNull.Value,
                                       If(selectItemDataType = DataType.xlNumber, CObj(0.0R), String.Empty),
                                                 i)).ToList()

        End Function

        ' Changed to a function to allow it to be called from tests
        Public Shared Function GetDataTableToInsert(table As Data.DataTable,
                                                    parameters As ParameterCollection,
                                                    objectType As XDIFObjectType,
                                                    selectedItems As SelectItemCollection,
                                                    Connection As Connection) As Data.DataTable
            ' Possibly we should always covert dates to numbers with the formatstring set
            ' to date, but for now this will get us a fairly decent result
            Dim convertDatesToNumbers = {XDIFObjectType.xdHorizontal, XDIFObjectType.Table}.Contains(objectType)

            ' Horizontal lists and tables take dates as numbers. Other types, such as xmacTable,
            ' keep native dates.
            Return GetDataTableToInsert(table, parameters, objectType, selectedItems, Connection, convertDatesToNumbers)
        End Function

        ' Changed to a function to allow it to be called from tests
        ''' <summary>
        ''' Convert a datatype into a Datatable suitable for insertion
        ''' by evalulating formulas where they are present,
        ''' and handling datatype issues
        ''' </summary>
        ''' <param name="table"></param>
        ''' <param name="parameters"></param>
        ''' <param name="objectType"></param>
        ''' <param name="selectedItems"></param>
        ''' <param name="convertDatesToNumbers">If selectedItems reference native date columns, this will cause them
        ''' to be converted to numbers if set to TRUE.  If set to FALSE they will be imported in native date format to the list.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDataTableToInsert(table As Data.DataTable,
                                                    parameters As ParameterCollection,
                                                    objectType As XDIFObjectType,
                                                    selectedItems As SelectItemCollection,
                                                    Connection As Connection,
                                                    convertDatesToNumbers As Boolean) As Data.DataTable

            ' Clone copies the schema without rows, so column types can still be changed before
            ' the data is loaded.
            Dim cleanTable = table.Clone

            Dim formulaValues = New Dictionary(Of SelectItem, FormulaValues)
            Dim columnAliasToSelectItem = New BiDirectionalDictionary(Of String, SelectItem)

            For Each item In selectedItems
                ' first evaluate data type for functions

                If item.IsFunction Then
                    SetSelectItemtDataType(item, table, selectedItems, convertDatesToNumbers)
                ElseIf item.IsValid And Not item.IsSkipped Then

                    Dim dt = DataType.xlVariant
                    ' Single throws unless exactly one result column matches the alias, ignoring
                    ' surrounding spaces.
                    Dim column = (From dc As DataColumn In cleanTable.Columns
                                     Where dc.ColumnName.Trim = item.ColumnAlias.Trim).Single

                    ' Records which result column belongs to which select item. The formula and
                    ' conversion steps below look columns up through this map.
                    columnAliasToSelectItem.Add(column.ColumnName, item)

                    If item.Column IsNot Nothing Then
                        dt = item.Column.DataType
                        If convertDatesToNumbers And {DataType.xlDateTime, DataType.xlDuration}.Contains(dt) Then
                            dt = DataType.xlNumber
                        End If
                    End If

                    If dt <> DataType.xlVariant Then
                        ' if we are inserting as the formatted number, set the Datatype of the column to number

                        column.DataType = DataTypeConvertor.GetTypeFromDataType(dt)

                    End If


                End If
            Next

            For i As Integer = 0 To selectedItems.Count - 1
                Dim selectedItem As SelectItem = selectedItems(i)
                If selectedItem.IsFunction OrElse Not selectedItem.IsValid Then
                    Dim formatString = String.Empty
                    If selectedItem.IsValid Then ' Only evaluate the formatString if it is not an invalid formula
                        Dim columnAliases = New List(Of String)
                        For Each cleancolumn As DataColumn In cleanTable.Columns
                            ' Every column in the clean table, including formula columns added
                            ' earlier in this loop, gets an entry here. Aliases the formula names
                            ' in braces are kept as they are.
                            Dim item = columnAliasToSelectItem(cleancolumn.ColumnName)
                            If selectedItem.Formula.Contains(String.Format("{{{0}}}", item.ColumnAlias)) Then
                                columnAliases.Add(item.ColumnAlias)
                            Else
                                ' Columns the formula does not name are listed as
                                ' TableAlias.OriginalAlias.
                                columnAliases.Add(String.Format("{0}.{1}", item.TableAlias, item.Column.OriginalAlias))
                            End If
                        Next
                        Dim paramNames = (From p In parameters Select p.DisplayName).ToArray()
                        formatString = FormatStringManager.GetIndexBasedFormatString(selectedItem.Formula,
                                                                                     columnAliases,
                                                                                     paramNames,
                                                                                     Connection.DataProvider)
                    End If

                    ' Formula items are evaluated in select order. Each one receives the values of
                    ' the formula items before it.
                    formulaValues.Add(selectedItem,
                                        GetResolvedFormulaValues(selectedItem, table, parameters, formatString, formulaValues))

                    ' A column added with no type holds strings. It keeps that type when neither
                    ' branch below applies.
                    Dim col = cleanTable.Columns.Add
                    col.ColumnName = selectedItem.ColumnAlias


                    ' The item's own type is used only if every row converted. Otherwise a column
                    ' whose values were all numeric becomes Double.
                    If selectedItem.Column.DataType <> DataType.xlVariant And Not formulaValues(selectedItem).AnyTypeMismatches Then
                        ' if we are inserting as the formatted number, set the Datatype of the column to number
                        col.DataType = DataTypeConvertor.GetTypeFromDataType(selectedItem.Column.DataType)
                    ElseIf formulaValues(selectedItem).AllNumeric Then
                        ' this should eliminate None $ currency values being inserted as strings that can cause tests to fail
                        col.DataType = GetType(Double)
                    End If

                    columnAliasToSelectItem.Add(selectedItem.ColumnAlias, selectedItem)

                End If
            Next


            ' now check the rest for conversion into date/number type
            ' we need to do this AFTER we handle the functions
            For Each item In selectedItems

                ' Plain columns that are dates, or whose table type differs from the item's type,
                ' are converted here. This runs after the formula pass, which reads the
                ' unconverted values.
                If item.IsValid AndAlso Not item.IsFunction AndAlso Not item.IsSkipped AndAlso item.Column IsNot Nothing Then
                    Dim colTo = cleanTable.Columns(columnAliasToSelectItem.GetBySecond(item))
                    If item.Column.DataType = DataType.xlDateTime OrElse colTo.DataType <> DataTypeConvertor.GetTypeFromDataType(item.Column.DataType) Then
                        Dim tmpfs = New FormulaValues(table, item)

                        For Each row As DataRow In table.Rows
                            ' The clean table is a clone of the source, so the clone's caption
                            ' finds the same column in the source table.
                            Dim val = row(colTo.Caption)
                            If TypeOf (val) Is DateTime AndAlso item.Column.DataType = DataType.xlDateTime Then
                                ' This removes time from any date/time valued cells in date columns
                                val = CType(val, DateTime).Date
                            End If

                            ' don’t worry about mismatches here as the formatstring should do a implicit conversion
                            tmpfs.Values.Add(DataTypeConvertor.Convert(val, DataTypeConvertor.GetDataTypeFromType(colTo.DataType)))
                            ' Blanking the source cell stops Load from failing on a value the
                            ' retyped column cannot hold. This changes the caller's table. The
                            ' converted value is written back further down.
                            row(colTo.Caption) = DBNull.Value
                        Next
                        ' Stored with the formula results, so the same write-back loop fills these
                        ' columns.
                        formulaValues.Add(item, tmpfs)

                    End If
                End If
            Next


            ' Load matches columns by name. Formula columns that do not exist in the source stay
            ' empty until they are filled below.
            cleanTable.Load(table.CreateDataReader)

            For i As Integer = 0 To selectedItems.Count - 1
                Dim item = selectedItems(i)
                ' Skipped items get a new empty column at their position. This must happen before
                ' the write-back, which addresses columns by select index.
                If item.IsSkipped Then
                    cleanTable.Columns.Add.SetOrdinal(i)
                ElseIf item.IsFunction OrElse Not item.IsValid Then
                    ' Formula and invalid columns were appended at the end and are moved to their
                    ' select position here.
                    cleanTable.Columns(columnAliasToSelectItem.GetBySecond(item)).SetOrdinal(i)
                End If
            Next

            'put our values into the formula columns
            For i = 0 To selectedItems.Count - 1
                If formulaValues.ContainsKey(selectedItems(i)) Then
                    For r As Integer = 0 To cleanTable.Rows.Count - 1
                        ' The write-back assumes the clean table has one row per source row, in
                        ' the same order.
                        cleanTable.Rows(r)(i) = formulaValues(selectedItems(i)).Values.Item(r)
                    Next
                End If

            Next

            ' Remove any selectedItems that have been excluded from the display list
            If Not objectType = XDIFObjectType.xmacTable Then
                ' Hidden items are dropped from every type except xmacTable. Only the first column
                ' whose name matches the alias is removed.
                For Each selectedItem In selectedItems
                    If Not selectedItem.Visible Then
                        For Each column As DataColumn In cleanTable.Columns
                            If column.ColumnName.Equals(selectedItem.ColumnAlias) Then
                                cleanTable.Columns.Remove(column)
                                Exit For
                            End If
                        Next
                    End If
                Next

            End If

            Return cleanTable

        End Function

        Public Sub ResizeColumns(ByVal columnIndexes As IList(Of Integer))
            If ObjectType = XDIFObjectType.xdHorizontal Then
                Throw New NotImplementedException
            End If

            If columnIndexes Is Nothing Then Throw New ArgumentNullException("columnIndexes")
            If Not columnIndexes.Any Then Throw New ArgumentException("No column indexes specified", "columnIndexes")

            Dim columns = SelectedItems.GetDBColumns

            ' Every index from the first to the last is resized, not only the ones listed. Indexes
            ' are zero-based, so [2, 5] resizes columns 3 to 6.
            For i = columnIndexes.First To columnIndexes.Last

                Dim column = DestinationRange.Columns(i + 1)
                column.AutoFit()
                Dim dbColumn = columns.ElementAtOrDefault(i)
                If dbColumn IsNot Nothing Then
                    ' The stored display width is a lower bound after AutoFit.
                    If column.ColumnWidth < dbColumn.DisplayWidth Then column.ColumnWidth = dbColumn.DisplayWidth
                End If


            Next

        End Sub

        Protected Sub SetRangeColumnWidths(target As IRange)
            ' Stops at whichever is shorter, the range or the result columns.
            For i = 1 To Math.Min(target.ColumnCount, ResultColumns.Count)
                Dim column = target.Columns(i)
                Dim dbColumn = ResultColumns(i - 1).Column
                If dbColumn.DisplayWidth > 0 Then
                    column.EntireColumn.ColumnWidth = dbColumn.DisplayWidth
                Else
                    ' Negative limits mean unset. The defaults are 8.43 and 45.
                    Dim minWidth = If(dbColumn.MinWidth < 0, 8.43, dbColumn.MinWidth)
                    Dim maxWidth = If(dbColumn.MaxWidth < 0, 45, dbColumn.MaxWidth)

                    If IRange_CountNonBlanks.CountNonBlanksX(column) > 0 Then
                        ' 25 is a reasonable temporary value before the AutoFit below
                        column.EntireColumn.ColumnWidth = 25.0
                    End If

                    column.EntireColumn.AutoFit()
                    If dbColumn.ApplySourceFormat Then
                        ' Source-formatted columns are kept at least as wide as the starting cell.
                        If column.EntireColumn.ColumnWidth < StartingCell.ColumnWidth Then
                            column.EntireColumn.ColumnWidth = StartingCell.ColumnWidth
                        End If
                    End If
                    ' check to see if the column is too narrow and enlarge as required.

                    If column.EntireColumn.ColumnWidth < minWidth Then
                        column.EntireColumn.ColumnWidth = minWidth
                        ' check to see if the column is too wide and shrink as required.
                    ElseIf column.EntireColumn.ColumnWidth > maxWidth Then
                        column.EntireColumn.ColumnWidth = maxWidth
                    End If

                End If
            Next
            ' The first row's height is fitted after the widths are set, because wrapped text
            ' depends on them.
            target.Rows(1).EntireRow.AutoFit()
        End Sub

        Public Sub ResizeColumns()
            Try
                If AutoFormat Then
                    ' get the current column width 
                    Dim maxwidth As Double = DestinationRange.Worksheet.StandardWidth

                    ' Horizontal lists use one common width: the widest autofitted column, and
                    ' never less than the sheet's standard width.
                    If ObjectType = XDIFObjectType.xdHorizontal Then
                        ' read in largest column width to use for all columns
                        For i = 1 To DestinationRange.ColumnCount
                            Dim column = DestinationRange.Columns(i)
                            column.AutoFit()
                            If column.EntireColumn.ColumnWidth > maxwidth Then
                                maxwidth = column.EntireColumn.ColumnWidth
                            End If
                        Next

                    End If

                    ' now shrink or autofit the column

                    For i = 1 To DestinationRange.ColumnCount
                        Dim column = DestinationRange.Columns(i)
                        Dim oldwidth = column.ColumnWidth
                        If ObjectType = XDIFObjectType.xdHorizontal Then
                            If column.ColumnWidth < maxwidth Then
                                ' set the width to the largest width of all the columns in the list
                                column.ColumnWidth = maxwidth
                            ElseIf column.ColumnWidth > maxwidth Then
                                ' if one column is larger than the others, then increase the width for all of them
                                maxwidth = column.ColumnWidth
                                i = 1
                            End If
                        Else
                            ' autofit will automatically compress in both directions
                            column.AutoFit()
                        End If
                        ' A column is never left narrower than it was before resizing.
                        If column.ColumnWidth < oldwidth Then
                            column.ColumnWidth = oldwidth
                        End If
                    Next

                    Dim columns = SelectedItems.GetDBColumns()
                    ' Resize Cells
                    Select Case ObjectType
                        Case XDIFObjectType.Table
                            SetRangeColumnWidths(DestinationRange)

                        Case XDIFObjectType.xdHorizontal
                            maxwidth = 0
                            For Each col As DBColumn In columns
                                If maxwidth < col.DisplayWidth Then maxwidth = col.DisplayWidth
                            Next

                            For i = 1 To DestinationRange.ColumnCount
                                Dim column = DestinationRange.Columns(i)
                                If column.ColumnWidth < maxwidth Then column.ColumnWidth = maxwidth
                            Next
                        Case XDIFObjectType.xmacTable, XDIFObjectType.ValidationList
                            ' A validation list's cells are kept at least as wide as a column list's.
                            For i = 1 To DestinationRange.ColumnCount
                                Dim column = DestinationRange.Columns(i)
                                If column.ColumnWidth < maxwidth Then column.ColumnWidth = maxwidth
                            Next
                        Case Else : Throw New NotSupportedException()
                    End Select
                End If
            Catch ex As Exception
                ' On a sheet with protected contents, resize errors are ignored and the list stays
                ' as built. Elsewhere they are rethrown.
                If Not DestinationRange.Worksheet.ProtectContents Then Throw
            End Try
        End Sub


        Public Overrides Sub SaveDefinition()
            MyBase.SaveDefinition()
            ' Runs after Build, so every select item's range points at its current column or row.
            UpdateSelectItemRanges(True)

            NameManager.SaveSelectItems(SelectedItems)
        End Sub


        Public Overrides Sub SaveOptions(ByVal worksheet As IWorksheet, ByVal options As ArgumentsDialogOptions)
            MyBase.SaveOptions(worksheet, options)
            With worksheet.Names
                .Add(NameManager.AutoFormat, options.AutoFormat, ForceShowNames)
                .Add(NameManager.ShowColumnHeaders, options.ShowColumnHeaders, ForceShowNames)
                .Add(NameManager.AutoFilter, options.ApplyExcelFilter, ForceShowNames)
                .Add(NameManager.DistinctValuesName, options.DistinctValues, ForceShowNames)
            End With

            NameManager.SaveSelectItems(SelectedItems)
            NameManager.SaveSortItems(SortItems)
            NameManager.SaveFilterItems(FilterItems)
        End Sub

        Public Overrides Sub SaveUserValues(worksheet As IWorksheet)
            ' This can become a bit out of sync in some circumstances e.g where datalist looks up userValues from parameters
            ' so increment the index from the list and not the UserValues collection
            Dim index = 0
            Dim parameterNames = From parameter In GetParameters() Select parameter.Name

            ' Old entries are deleted first, so indexes left over from a longer earlier parameter
            ' list do not remain.
            DeleteUserValueNames(worksheet)

            ' if value is over 255 chars then the userValue for that parameter is saved as a numeric range name
            ' and stored on the Data sheet. This approach makes use of the SaveLongString and GetLongString methods.
            For Each p In parameterNames
                ' Gives Nothing when there are fewer user values than parameters.
                Dim uservalue = GetObjectValue(UserValues.ElementAtOrDefault(index))
                Dim longstring = TryCast(uservalue, String)

                ' Every string value takes this path, whatever its length.
                If longstring IsNot Nothing Then
                    NameManager.SaveLongString(NameManager.UserValuesName(index), longstring, ForceShowNames)
                Else
                    worksheet.Names.Add(NameManager.UserValuesName(index), uservalue, ForceShowNames)
                End If

                ' The parameter name is stored under the same index, so each value can be matched
                ' to its parameter when read back.
                worksheet.Names.Add(NameManager.ParameterNamesName(index), p, ForceShowNames)

                index = index + 1
            Next

        End Sub

        Public Overridable Sub SetProperties(ByVal values As ArgumentsDialogValues)
            If values Is Nothing Then Throw New ArgumentNullException("values")
            UserValues = values.UserValues
            ' Set before SelectedItems. That setter reads the current items to keep as originals,
            ' and loading them takes header aliases from the sheet only when headers were and
            ' still are shown.
            InsertColumnHeaders = values.Options.ShowColumnHeaders

            SelectedItems = values.SelectItems
            SortItems = values.SortItems

            AutoFormat = values.Options.AutoFormat
            FilterItems = values.FilterItems

            UserDefinedName = values.Options.UserDefinedName
        End Sub

        ''' <summary>
        ''' Update the Range objects for select items which were created with the auto discovery feature.
        ''' </summary>
        ''' <param name="overwrite">If true then update all select items, including those that were not autodiscovered.</param>
        Protected Sub UpdateSelectItemRanges(ByVal overwrite As Boolean)
            ' in 2003 where there are no select rules from Excel you need to ensure that the Range property is populated for each
            ' selArg item.  In Excel 2007, or with select rules this should already be true.
            Select Case ObjectType
                Case XDIFObjectType.Table, XDIFObjectType.xmacTable
                    ' Get the visible select items that correspond to Excel columns
                    Dim visibleSelectItems = SelectedItems.GetVisibleSelectItems()

                    ' Visible item i is given column i of the destination. Items beyond the
                    ' destination's column count keep their range.
                    For i = 0 To DestinationRange.ColumnCount - 1

                        If i < visibleSelectItems.Count() Then
                            If overwrite OrElse visibleSelectItems(i).Range Is Nothing Then
                                visibleSelectItems(i).Range = Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst + i, DestinationRange.ColumnFirst + i)
                            End If
                        End If


                    Next


                Case XDIFObjectType.xdHorizontal

                    ' Horizontal lists map every selected item, hidden or not, to a row.
                    For i = 0 To DestinationRange.RowCount - 1

                        If i < SelectedItems.Count Then
                            If overwrite OrElse SelectedItems(i).Range Is Nothing Then
                                SelectedItems(i).Range = Worksheet.Range(DestinationRange.RowFirst + i, DestinationRange.RowFirst + i, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)
                            End If
                        End If

                    Next

            End Select

        End Sub


#End Region

#Region "DataList Manipulation Methods"
        Private Shared Function OrderByDirection(list As RangeDictionary, moveCount As Integer) As IEnumerable(Of IndexedRange)
            Dim result As IEnumerable(Of IndexedRange) = Nothing
            ' For positive moves, the farthest ranges go first so that moved content never lands
            ' on a range not yet moved. For negative moves, the nearest go first. A zero count
            ' returns Nothing, so callers must not pass zero.
            Select Case True
                Case moveCount < 0
                    result = list.Values.OrderBy(Function(item As IndexedRange) item.index)
                Case moveCount > 0
                    result = list.Values.OrderByDescending(Function(item As IndexedRange) item.index)
            End Select
            Return result
        End Function

        ''' <summary>
        ''' Move the specified lists down or to the right.
        ''' </summary>
        ''' <param name="list">A collection of lists to be moved. The specific objects are ignored and only their location is required.</param>
        ''' <param name="direction"></param>
        ''' <param name="moveCount"></param>
        ''' <remarks></remarks>
        Private Shared Sub Move(ByVal list As RangeDictionary, ByVal direction As xlDirection, ByVal moveCount As Integer)
            Dim orderedList = OrderByDirection(list, moveCount)

            For Each item In orderedList
                Select Case direction
                    ' Up and down both offset rows by moveCount, and left and right both offset
                    ' columns; the sign of moveCount decides the direction.
                    Case xlDirection.xlUp
                        Dim cutRange As IRange = item.range
                        cutRange.Cut(cutRange.Offset(moveCount, 0))
                    Case xlDirection.xlToRight
                        Dim cutRange As IRange = item.range
                        cutRange.Cut(cutRange.Offset(0, moveCount))
                    Case xlDirection.xlDown
                        Dim cutRange As IRange = item.range
                        cutRange.Cut(cutRange.Offset(moveCount, 0))
                    Case xlDirection.xlToLeft
                        Dim cutRange As IRange = item.range
                        cutRange.Cut(cutRange.Offset(0, moveCount))
                    Case Else : Throw New ArgumentException("Bad direction!")
                End Select
            Next

        End Sub

        ''' <summary>
        ''' Determine the current range in the sheet by its headers.
        ''' </summary>
        ''' <param name="target">Any cell in the range.</param>
        ''' <returns>A range object representing the list.</returns>
        ''' <remarks></remarks>
        Private Shared Function GetCurrentRegionXByAllDimensions(target As IRange, objectType As XDIFObjectType) As IRange
            ' The result combines the region found for the list's own orientation with the region
            ' found for the other orientation.
            Dim range = IRange_CurrentRegion.CurrentRegionX(target, objectType, 0, 0, False)

            If objectType = XDIFObjectType.Table Then
                range = target.Application.Range(range, IRange_CurrentRegion.CurrentRegionX(target, XDIFObjectType.xdHorizontal, 1, 1, False))
            Else
                range = target.Application.Range(range, IRange_CurrentRegion.CurrentRegionX(target, XDIFObjectType.Table, 1, 1, False))
            End If

            Return range
        End Function

        ''' <summary>
        ''' Named adjacent ranges as all the adjacent ranges to a given cell.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="resultRanges"></param>
        ''' <param name="direction"></param>
        Private Shared Sub GetAdjacentRanges(
        target As IRange, direction As xlDirection, resultRanges As RangeDictionary, objectType As XDIFObjectType)
            GetAdjacentRanges(target, direction, resultRanges, 0, objectType)
        End Sub

        ''' <summary>
        ''' Named adjacent ranges as all the adjacent ranges to a given cell.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="resultRanges"></param>
        ''' <param name="direction"></param>
        ''' <param name="depth">The depth of recursion, 0 indicates first call.</param>
        Private Shared Sub GetAdjacentRanges(
              target As IRange, direction As xlDirection, resultRanges As RangeDictionary, depth As Integer, objectType As XDIFObjectType)

            ' All of the following code is Excel's equivalent to this selection.CurrentRegion.
            'Deliberately calling GetCurrentRegionXByAllDimensions which ignores blank adjacent cells. If you change this
            ' code to use the standard current-region function bear in mind that there may be blank cells in the 1st row
            ' between the headers and the data. In this case, we don’t want the header information in our current dest. range
            Dim currentRegion = GetCurrentRegionXByAllDimensions(target, objectType)

            ' Regions are keyed by address. A region already recorded is not explored again, which
            ' ends the recursion.
            If Not resultRanges.ContainsKey(currentRegion.Address) Then
                Dim lastRegion As IRange
                Dim acceptRegion = True

                If direction = xlDirection.xlDown Then
                    'Only look further if there is used content beyond this region.
                    lastRegion = currentRegion.Rows(currentRegion.RowCount)
                    ' Exploring continues only if the used range reaches past this region's last
                    ' row or column.
                    acceptRegion = lastRegion.RowLast < lastRegion.Worksheet.UsedRange.RowLast
                Else
                    lastRegion = currentRegion.Columns(currentRegion.ColumnCount)
                    acceptRegion = lastRegion.ColumnLast < lastRegion.Worksheet.UsedRange.ColumnLast
                End If

                If acceptRegion Then

                    ' Each cell of the region's last row or column is a starting point for finding
                    ' the next block of content in the move direction.
                    For i = 1 To lastRegion.Cells.Count

                        ' progressively check cells that might be an adjacent table.
                        Dim start = lastRegion.Cells(i)

                        'Find the ending location of this list and explore it.
                        Dim destination = start.[End](direction)

                        ' Below the first level, a cell whose End does not move has no further
                        ' content, so it is skipped.
                        If start.Address = destination.Address AndAlso depth > 0 Then Continue For

                        ' Recurses only if End landed inside the used range.
                        If ExcelProviders.Application.Intersect(destination, destination.Worksheet.UsedRange) IsNot Nothing Then GetAdjacentRanges(destination, direction, resultRanges, depth + 1, objectType)

                    Next
                End If

                ' Only regions found by recursion are recorded. The list's own region at depth 0
                ' is never moved.
                If depth > 0 AndAlso Not resultRanges.ContainsKey(currentRegion.Address) Then
                    ' The first column or row is stored so moves can be ordered by position.
                    Dim index = GetRegionIndex(currentRegion, direction)
                    resultRanges.Add(currentRegion.Address, New IndexedRange(index, currentRegion))
                End If
            End If

            'at the end of this function we need to move our list if it was originally located
            'in the path of another so we can "view" it. :)
            ' added check that the list being inserted is still in the destination range
            If depth = 0 AndAlso DestinationRangeHelpers.IsInDestinationRange(target) Then
                Dim targetDestination = DestinationRangeHelpers.GetDestinationRangeName(target).RefersToRange

                ' When the list's stored range differs from the region found at it, the strip
                ' beside the list also has to be moved.
                If targetDestination.Address <> currentRegion.Address Then
                    Dim expansionDirection As IRange = Nothing

                    If objectType = XDIFObjectType.xdHorizontal Then
                        expansionDirection = targetDestination.Worksheet.Range(targetDestination.RowLast + 1, currentRegion.RowLast, targetDestination.ColumnFirst, currentRegion.ColumnLast)
                    Else
                        expansionDirection = targetDestination.Worksheet.Range(currentRegion.RowFirst, currentRegion.RowLast, targetDestination.ColumnLast + 1, currentRegion.ColumnLast)
                    End If

                    ' Check if the new expansion range intersects with the former dest. range. Don’t track such intersections.
                    ' This is a problem, for example, when inserting two lists vertically adjacent with no whitespace between them.
                    ' In this case, without this check, the expansion range will be designated from the other list, which makes the
                    ' logic just to the left, incorrectly assume the expansion range intersects with the table in column A
                    ' The problem still remains (though greatly reduced) if the other list
                    ' is modified (rows added). In this case if the modification adds rows to cover what was previously the
                    ' expansion range, the original list will be overwritten whether or not we track the expansion-range-intersection.
                    ' As the modified range shifts down these rows, the code again assumes the expanded range will cover the
                    ' original list.
                    If ExcelProviders.Application.Intersect(targetDestination, expansionDirection) _
                        Is Nothing Then
                        Dim index = GetRegionIndex(expansionDirection, direction)
                        resultRanges.Add(expansionDirection.Address, New IndexedRange(index, expansionDirection))
                    End If
                End If

                ' Runs backwards because entries are removed and added inside the loop.
                For i = resultRanges.Count - 1 To 0 Step -1
                    Dim indexedRange = resultRanges.Values(i)
                    Select Case direction
                        Case xlDirection.xlToRight

                            ' A region that starts within the list's own span is not moved as a
                            ' whole. Only the part past the list's last column is kept for moving.
                            If indexedRange.range.ColumnFirst <= targetDestination.ColumnLast Then

                                resultRanges.Remove(indexedRange.range.Address)
                                If indexedRange.range.ColumnLast > targetDestination.ColumnLast Then
                                    'handle the case when a pre-existing list range is wider than the inserted one
                                    'not sure if we should be worried about the direction parameter here (probably by definition since we are dealing
                                    'with the special adjacent-list-adjusment case where a pre-existing list's range intersects the destination range.)
                                    Dim rangeToMove = targetDestination.Worksheet.Range(indexedRange.range.RowFirst, indexedRange.range.RowLast, targetDestination.ColumnLast + 1, indexedRange.range.ColumnLast)
                                    resultRanges.Add(rangeToMove.Address, New IndexedRange(indexedRange.index, rangeToMove))
                                    i += 1
                                End If
                            End If
                        Case xlDirection.xlDown
                            ' The same rule applies downwards: only the rows past the list's last
                            ' row are kept for moving.
                            If indexedRange.range.RowFirst <= targetDestination.RowLast Then
                                resultRanges.Remove(indexedRange.range.Address)
                                If indexedRange.range.RowLast > targetDestination.RowLast Then
                                    'handle the case when a pre-existing list range is longer than the inserted one
                                    'not sure if we should be worried about the direction parameter here (probably by definition since we are dealing
                                    'with the special adjacent-list-adjusment case where a pre-existing list's range intersects the destination range.)
                                    Dim rangeToMove = targetDestination.Worksheet.Range(targetDestination.RowLast + 1, indexedRange.range.RowLast, indexedRange.range.ColumnFirst, indexedRange.range.ColumnLast)
                                    resultRanges.Add(rangeToMove.Address, New IndexedRange(indexedRange.index, rangeToMove))
                                    i += 1
                                End If
                            End If

                    End Select
                Next
            End If

        End Sub

        Private Shared Function GetRegionIndex(ByVal currentRegion As IRange, ByVal direction As xlDirection) As Integer
            ' Need the row of the first selected cell
            Select Case direction
                Case xlDirection.xlToRight
                    ' Only right and down are used by the adjacent-list search. Other directions
                    ' throw.
                    Return currentRegion.Column
                Case xlDirection.xlDown
                    Return currentRegion.Row
                Case Else
                    Throw New ArgumentException("Bad direction!")
            End Select
        End Function


        ''' <summary>
        ''' Check A1 style whitespace between named destination ranges IN A WORKSHEET
        ''' </summary>
        ''' <returns></returns>
        Private Function CheckForWhitespace() As Integer
            Dim currentbookNames = DestinationRangeHelpers.GetDestinationRangeNames(DestinationRange.Worksheet)

            'get a collectionofObjects of everything except the one we are currently working with.
            currentbookNames = currentbookNames.Where(Function(item As IName) item.RefersToRange IsNot Nothing AndAlso
                                                                               Not item.RefersToRange.Address = DestinationRange.Address AndAlso
                                                                               item.RefersToRange.ColumnLast >= DestinationRange.ColumnFirst AndAlso
                                                                               Not item.RefersToRange.RowLast < DestinationRange.RowFirst)

            Dim count = 0

            'Handle whitespace to the left based on the difference in the number of columns (inserted vs. new request)
            Select Case ObjectType
                Case XDIFObjectType.xdHorizontal

                    ' For horizontal lists the columns are laid out as rows, so the column
                    ' difference is applied to rows.
                    Dim numTemp As Integer = DestinationRange.RowLast + NumColumnsDifference
                    currentbookNames = currentbookNames.Where(Function(item As IName) item.RefersToRange.RowFirst <= numTemp)

                    If NumColumnsDifference > 0 Then
                        Dim dataListGrowthArea = DestinationRange.Worksheet.Range(
                                                 DestinationRange.RowLast + 1,
                                                 DestinationRange.RowLast + NumColumnsDifference,
                                                 DestinationRange.ColumnFirst, DestinationRange.ColumnLast + NumRowsDifference)

                        For j = 1 To dataListGrowthArea.RowCount
                            Dim currentRow = dataListGrowthArea.Rows(j)

                            If Not RangeHelpers.IsEmptyRange(currentRow) Then
                                ' Neighbours move by the number of growth rows from the first
                                ' occupied one onwards. Example: 4 new rows with content first
                                ' found in row 2 gives 4 - (2 - 1) = 3.
                                count = dataListGrowthArea.RowCount - (j - 1)
                                Exit For
                            End If
                        Next
                    End If

                Case XDIFObjectType.Table, XDIFObjectType.xmacTable

                    Dim numTemp As Integer = DestinationRange.ColumnLast + NumColumnsDifference
                    currentbookNames = currentbookNames.Where(Function(item As IName) item.RefersToRange.ColumnFirst <= numTemp)

                    'Loop through each column in the difference area and check for empty cells and deselected columns
                    If NumColumnsDifference > 0 Then
                        Dim dataListGrowthArea = DestinationRange.Worksheet.Range(
                                                 DestinationRange.RowFirst, DestinationRange.RowLast + NumRowsDifference,
                                                 DestinationRange.ColumnLast + 1, DestinationRange.ColumnLast + NumColumnsDifference)

                        For j = 1 To dataListGrowthArea.ColumnCount

                            Dim currentColumn = dataListGrowthArea.Columns(j)

                            If Not RangeHelpers.IsEmptyRange(currentColumn) Then
                                ' Example: 4 new columns with content first found in column 2
                                ' gives 3 moves. Fully empty growth columns give 0.
                                count = dataListGrowthArea.ColumnCount - (j - 1)

                                Exit For
                            End If
                        Next
                    ElseIf NumColumnsDifference < 0 Then
                        ' A shrinking table returns the negative difference, so neighbours move
                        ' back after the build. The horizontal branch never returns a negative
                        ' count.
                        count = NumColumnsDifference
                    End If
            End Select

            Return count
        End Function


        Public Sub GetAdjacentListInformation(ByRef direction As xlDirection, ByRef rangeDictionary As RangeDictionary)
            ' Lists of type xmacTable never search for or move neighbours.
            If Not ObjectType = XDIFObjectType.xmacTable Then
                AdjacentListMoves = CheckForWhitespace()

                ' With no moves needed, direction and the dictionary are left untouched.
                If AdjacentListMoves = 0 Then Exit Sub

                If ObjectType = XDIFObjectType.xdHorizontal Then
                    direction = xlDirection.xlDown
                Else
                    direction = xlDirection.xlToRight
                End If

                GetAdjacentRanges(DestinationRange, direction, rangeDictionary, Me.ObjectType)
            End If

        End Sub

        <Obsolete("Do not use this anymore!")>
        Public Sub ProcessAdjacentLists(moveCount As Integer)
            If moveCount = 0 Then Exit Sub

            Dim direction As xlDirection
            If ObjectType = XDIFObjectType.xdHorizontal Then
                direction = xlDirection.xlDown
            Else
                direction = xlDirection.xlToRight
            End If

            Dim rangeDictionary As New RangeDictionary()
            GetAdjacentRanges(DestinationRange, direction, rangeDictionary, Me.ObjectType)

            'Move other lists and other dynamic content to the right/bottom so we don't over-write
            Move(rangeDictionary, direction, moveCount)

        End Sub

#End Region

#Region " Helper functions "


        Private Function GetParameters() As ParameterCollection
            Dim parameters = New ParameterCollection(XDIFObject, XDIFObject.VisibleParameters)

            If FilterItems IsNot Nothing AndAlso FilterItems.Any Then
                parameters.AddFilterParameters(FilterItems, Connection)
            End If
            Return parameters
        End Function


        ''' <summary>
        ''' Used by DefaultRequiredParamValuesToFirstLookupValue().
        ''' </summary>
        ''' <param name="dbValue"></param>
        ''' <param name="parameterDatatype">Datatype of the parameter, used to quote date params.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ConvertDBValueToUserValue(ByVal dbValue As Object, ByVal parameterDatatype As DataType) As String
            Dim userValue = dbValue.ToString

            ' A blank database value becomes "=" before the leading "=" is added.
            userValue = If(String.IsNullOrWhiteSpace(userValue), "=", userValue)

            ' Values over 255 characters are resolved with their quotes doubled instead of being
            ' formatted for input.
            If userValue.Length() > 255 Then
                userValue = ResolveLongstring.ResolveLongString(ExcelProviders.Application, String_DoubleDoubleQuotes.DoubleDoubleQuotes(userValue))
            Else
                ' Format user value so it displays correctly in the UserValueEntryForm
                Dim converter = New ExcelUserValueConverter(Worksheet, False, Globals.ApplicationInformation.ArrayColumnSeparator, ForceShowNames)

                userValue = converter.FormatForInput(userValue, parameterDatatype)
            End If

            Return "=" + userValue
        End Function

        Public Sub DefaultRequiredParamValuesToFirstLookupValue()
            Dim parameters = GetParameters()

            Dim userValueList = UserValues.ToList()
            ' userValueList is indexed by parameter position below, so it is brought in line with
            ' the parameters first.
            UserValuesManager.FixUserValuesCollection(userValueList, parameters, NameManager.GetParameterNames, 0)
            UserValues = userValueList

            'Set parameter values
            parameters.SetUserValues(Arguments)

            'Default all models in all parameters to right-most table name
            parameters.DefaultUserValues(False, True)

            For Each requiredParam In parameters.Where(Function(p) p.IsRequired AndAlso p.UserValue.IsMissing)
                If requiredParam.Lookup?.Query Is Nothing Then
                    Trace.WriteLine($"Parameter {requiredParam.Name} has no default value and no lookup query, unable to set it’s value")
                    Continue For
                End If

                Dim index = parameters.IndexOf(requiredParam)
                Dim request = New ExecuteLookupRequest(requiredParam.Lookup, Arguments, Connection)
                Dim lookupValues As Data.DataTable = Globals.DataEngine.GetDataTable(request)

                ' Takes the first column of the lookup's first row as the default.
                userValueList(index) = ConvertDBValueToUserValue(lookupValues.Rows(0)?.ItemArray?(0), requiredParam.DataType)
            Next

            UserValues = userValueList

        End Sub

#End Region

#Region " RefreshMode  "


        Public Sub Reset(resetMode As ListRefreshFlags)
            RefreshMode = resetMode

            ' Resetting columns reloads the select and sort items from the list definition and
            ' clears filters before the query runs.
            If RefreshMode.HasFlag(ListRefreshFlags.ResetChoosenColumns) Then
                ' Reset the select and sort items and remove any filters
                SelectedItems = XDIFObjectBase_GetSelectItems.GetSelectItems(XDIFObject, Connection)
                SortItems = XDIFObjectBase_GetSortItems.GetSortItems(XDIFObject, Connection)
                FilterItems?.Clear()
            End If

            ExecuteQuery(SelectedItems, SortItems, FilterItems)

            Using stateManager As ExcelStateManager = New ExcelStateManager
                ' Calculation stays manual during the rebuild. The Finally block restores it even
                ' if Build or a save throws.
                stateManager.SetToManual()
                Try
                    Build()
                    SaveDefinition()
                    NameManager.SaveSortItems(SortItems)
                    NameManager.SaveFilterItems(FilterItems)
                Finally
                    stateManager.RestoreFromManual()
                End Try
            End Using

            ' The flags apply to this one reset only.
            RefreshMode = ListRefreshFlags.NotSet
        End Sub

        Public Sub SetQueryItems(selectItems As SelectItemCollection, sortItems As SortItemCollection, filterItems As FilterItemCollection)
            ' Setting the originals first makes the given items the baseline.
            ' GetChangedSelectItemIndexes then reports no change until they are replaced again.
            OriginalSelectItems = selectItems
            OriginalSortItems = sortItems
            Me.SelectedItems = selectItems
            Me.SortItems = sortItems
            Me.FilterItems = filterItems

        End Sub

#End Region

    End Class
End Namespace
