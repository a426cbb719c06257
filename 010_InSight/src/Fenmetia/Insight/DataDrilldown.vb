' Places a query result as a formatted table on a worksheet and can merge two such results into a
' side-by-side comparison. Build raises the base updating event, resolves column visibility and
' calls InsertDrilldown, which creates the destination shape, fills it and calls ApplyStyle for
' widths, formats and hyperlinks. DataTableToInsert and ResultColumns are filled lazily from
' ExecutionResult and then cached. The formatting and hyperlink code finds each worksheet column
' by its position in ResultColumns, so the table columns and the visible result columns must line
' up. MergeWith swaps both the data table and the configuration object for a comparison built from
' two drill-downs.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Extensions
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public NotInheritable Class DataDrilldown
    Inherits DataObject
    ''' <summary>
    ''' Cached table to write. It falls back to ExecutionResult and is replaced by MergeWith.
    ''' </summary>
    Private _dataTableToInsert As Data.DataTable
    Public Sub New(startingCell As IRange, drilldown As DrillDown)
        MyBase.New(startingCell)
        Me.XDIFObject = drilldown
    End Sub
    Public Property DataTableToInsert As Data.DataTable
        Get
            ' The first read takes ExecutionResult. If that is still Nothing, the cache stays
            ' empty and the next read tries again.
            If _dataTableToInsert Is Nothing Then
                _dataTableToInsert = ExecutionResult
            End If
            Return _dataTableToInsert
        End Get
        Protected Set(value As Data.DataTable)
            _dataTableToInsert = value
        End Set
    End Property
    Public Overrides Property UserValues As IEnumerable(Of String)
        Get
            Return MyBase.UserValues
        End Get
        Set(value As IEnumerable(Of String))
            MyBase.UserValues = value
            ' DistinctArrayValues runs on Arguments after each assignment, so the argument list is
            ' adjusted whenever user values change.
            Arguments.DistinctArrayValues
        End Set
    End Property
    Private _resultColumns As SelectItemCollection = Nothing
    ''' <summary>
    ''' Built once, on the first read after an execution result exists. Until then it returns
    ''' Nothing and is not cached.
    ''' </summary>
    Public Overrides ReadOnly Property ResultColumns As SelectItemCollection
        Get
            If _resultColumns Is Nothing AndAlso ExecutionResult IsNot Nothing Then
                Dim tables As IEnumerable(Of IDBTable)
                ' The column source tables come from parsing the executed command text when the
                ' provider supports the query builder and the query can be edited. Otherwise they
                ' are the tables the configured query lists as used.
                If Me.Connection.DataProvider.SupportsQueryBuilder AndAlso XDIFObject.ResultQuery.IsQueryEditPossible Then
                    tables = Me.Connection.GetDBModel.GetTablesFromCommandText(Me.ExecutedQuery.QueryText.Text)
                Else
                    tables = XDIFObject.ResultQuery.UsedTables
                End If
                _resultColumns = SelectItem.GetSelectItemsFromExecutionResultAndColumns(
                ExecutionResult, DirectCast(XDIFObject, DrillDown).Columns,
                    XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject), tables)
                ' Only visible items are kept. Later code uses positions in this collection as
                ' worksheet column offsets, so hidden columns do not take a slot.
                _resultColumns = New SelectItemCollection(_resultColumns.GetVisibleSelectItems)
            End If
            Return _resultColumns
        End Get
    End Property
    Private _parameters As ParameterCollection
    Public Property Parameters As ParameterCollection
        Get
            ' The first read takes the runtime parameters of the executed request, if there is
            ' one.
            If _parameters Is Nothing And ExecutedRequest IsNot Nothing Then
                _parameters = ExecutedRequest.RuntimeParameters
            End If
            Return _parameters
        End Get
        Set(value As ParameterCollection)
            _parameters = value
            ' The setter also rebuilds Arguments from each parameter's UserValue in collection
            ' order, so value must not be Nothing.
            Arguments = (From p As Parameter In value Select p.UserValue).ToList
            Arguments.DistinctArrayValues
        End Set
    End Property

    Public Overrides Function Build() As IRange
        Dim drilldownShape As IRange = Nothing
        If Me.ObjectType = XDIFObjectType.Undefined Then Throw New ArgumentException("Object type not set.")
        Dim cancelArgs As New System.ComponentModel.CancelEventArgs
        ' Handlers can cancel. In that case nothing is written, drilldownShape stays Nothing and
        ' DestinationRange is cleared below.
        MyBase.OnUpdating(cancelArgs)
        If Not cancelArgs.Cancel Then
            Try
                Dim DrillDown As DrillDown = DirectCast(XDIFObject, DrillDown)
                If XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) OrElse
                (DrillDown.Columns IsNot Nothing AndAlso DrillDown.Columns.Count <> 0) Then
                    For Each drillDownColumn As Column In DrillDown.Columns
                        drillDownColumn.ResolveVisibility(ExecutedRequest.RuntimeParameters, Connection)
                    Next
                    drilldownShape = InsertDrilldown(StartingCell)
                End If
            Catch ex As Exception
                Throw
            Finally
                ' OnUpdated fires whether insertion succeeds or throws, but only when the update
                ' was not cancelled.
                MyBase.OnUpdated(EventArgs.Empty)
            End Try
        End If

        ' InsertDrilldown sets this flag when FillRange fails while there was a footer or rows to
        ' write.
        If Me.RefreshErrorsoccurred Then
            InsightMsgBox.Show(
                $"An error occurred updating the {"Drill Down"} '{CType(Me.XDIFObject, NamedConfigurationNode).Name}' - could not set the value for at least one cell. You should check the returned results")
        End If

        Me.DestinationRange = drilldownShape
        Return drilldownShape
    End Function
    ''' <summary>
    ''' Turns each result column that has a Url into HYPERLINK formulas, one per data row, keeping
    ''' the cell's current value as the display text.
    ''' </summary>
    Private Sub ApplyHyperlinks()
        Dim itemNames As List(Of String) = (From item As DataColumn In Me.DataTableToInsert.Columns Select item.ColumnName).ToList
        Dim UsedLinks As New Dictionary(Of Integer, String)
        For Each item As SelectItem In
                (From item1 As SelectItem In ResultColumns Where Not String.IsNullOrWhiteSpace(item1.Column.Url))
            ' The position in ResultColumns gives the worksheet column, offset by one. Rows run
            ' from 2, below the header, to the last row, or the one before it when a footer
            ' exists. For example, 10 rows with a footer give rows 2 to 9.
            Dim columnNumber As Integer = ResultColumns.IndexOf(item)
            Dim numRows As Integer = DestinationRange.Columns(columnNumber + 1).Cells.Count
            Dim targetColumn As IRange = DestinationRange.Worksheet.Range(
                DestinationRange.Columns(columnNumber + 1).Cells.Item(2, -1),
                DestinationRange.Columns(columnNumber + 1).Cells.Item(numRows - Convert.ToInt32(Me.FooterRequired()), -1))
            Dim runtimeParameters As ParameterCollection
            If Me.Arguments IsNot Nothing Then
                runtimeParameters = ParameterCollection.CreateRuntimeParameters(XDIFObject, Connection, Arguments)
            Else
                runtimeParameters = New ParameterCollection
            End If
            ' A one-column array sized to the data rows, so the whole column can be written in a
            ' single assignment.
            Dim values(Me.DataTableToInsert.Rows.Count - 1, 0) As Object
            For rowCount As Integer = 0 To Me.DataTableToInsert.Rows.Count - 1
                ' Each row's URL template is resolved against that row's data and the runtime
                ' parameters, then evaluated. UsedLinks is shared across all columns and rows of
                ' this call.
                Dim formattedURL As String = Evaluator.EvalToString(
                        ResolveFormatString(item.Column.Url, Me.DataTableToInsert, item,
                            columnNumber, rowCount, runtimeParameters, Connection.DataProvider, UsedLinks).ToString, XDIFObject)
                ' A blank URL leaves the row's existing value in place.
                If String.IsNullOrWhiteSpace(formattedURL) Then
                    values(rowCount, 0) = targetColumn.Cells.Item(rowCount + 1, -1).Value
                Else
                    ' The URL and the display value are placed inside double quotes in the
                    ' formula.
                    values(rowCount, 0) = String.Format("=HYPERLINK(""{0}"",""{1}"")", formattedURL, targetColumn.Cells.Item(rowCount + 1, -1).Value)
                End If
            Next
            Try
                targetColumn.Value = values
            Catch ex As Exception
                Throw New InsightException("Failed to set URL.")
            End Try
        Next
    End Sub
    Private Function GetColumnsToResolve(formula As String) As IEnumerable(Of String)
        Dim returnValue As New List(Of String)
        ' The lazy match keeps tokens separate: "{$A}-{$B}" yields "{$A}" and "{$B}", braces
        ' included.
        Dim colMatch As Match = Regex.Match(formula, "(?<column>\{\$.*?\})")
        Do While colMatch.Success
            returnValue.Add(colMatch.Groups("column").ToString)
            colMatch = colMatch.NextMatch
        Loop
        Return returnValue
    End Function

    Private Sub SetFormats(target As IRange, hasHeader As Boolean, hasFooter As Boolean)
        target.Application.ActiveWindow.DisplayGridlines = False
        ' Body formats go first because they cover whole columns, including the header and footer.
        ' The header and footer settings then override them.
        SetBodyFormats(target)
        If hasHeader Then SetHeaderFormats(target)
        If hasFooter Then SetFooterFormats(target)
        Try
            target.Value = target.Value
        Catch ex As Exception
            'Could get a problem here changing the value ot the cells with formulae. Has to be
            ' done to get the number formatting right in Excel for 2013. Ignore error silently.
        End Try
    End Sub

    Private Sub SetFooterFormats(target As IRange)
        Dim toApplyNumberFormat As Boolean = True
        Dim DrillDown As DrillDown = DirectCast(XDIFObject, DrillDown)
        ' Works only on the last row of target. The loop stops at the first column that has no
        ' configured column or does not show a footer.
        For i As Integer = 0 To target.ColumnCount - 1
            If i >= DrillDown.Columns.Count OrElse Not Me.ResultColumns(i).Column.ShowFooter Then Exit For
            Dim targetColumn As IRange = target.Cells.Item(target.RowCount, i + 1)
            ' Aggregate footer cells get the General format only while earlier attempts succeeded.
            ' Once TrySetNumberFormatX returns False, later columns skip it.
            If toApplyNumberFormat AndAlso Not XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) AndAlso ResultColumns(i).IsAggregate Then
                toApplyNumberFormat = targetColumn.TrySetNumberFormatX("General")
            End If
            Try
                targetColumn.Font.Bold = True
                targetColumn.Borders(XlBordersIndex.xlEdgeTop).LineStyle = XlLineStyle.xlContinuous
            Catch ex As Exception
                ' Formatting errors are ignored only on a sheet whose contents are protected.
                ' Elsewhere they propagate.
                If Not targetColumn.Worksheet.ProtectContents Then Throw
            End Try
            ExcelStateManager.Sleep()
        Next
    End Sub

    Private Sub SetHeaderFormats(target As IRange)
        ' Formats row 1 of target, one cell per result column.
        For i As Integer = 0 To Me.ResultColumns.Count - 1
            Dim targetCell As IRange = target.Cells.Item(1, i + 1)
            Dim ha As XlHAlign = XlHAlign.xlHAlignGeneral
            Dim va As XlVAlign = XlVAlign.xlVAlignBottom
            Dim showHeader As Boolean = True

            If Not XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject) Then
                With Me.ResultColumns(i).Column
                    showHeader = .ShowHeader
                    ' The starting cell's alignment applies first, and explicit column alignments
                    ' then override it.
                    If .ApplySourceFormat Then
                        ha = Me.StartingCell.HorizontalAlignment
                        va = Me.StartingCell.VerticalAlignment
                    End If
                    If .HorizontalAlign <> Configuration.HorizontalAlign.None Then
                        ha = GetXLHorizontalAlignment(.HorizontalAlign)
                    End If
                    If .VerticalAlign <> Configuration.VerticalAlign.None Then
                        va = GetXLVerticalAlignment(.VerticalAlign)
                    End If
                End With
            End If

            If showHeader Then
                Try
                    ' "@" is Excel's Text format, so header names stay literal text.
                    targetCell.NumberFormat = "@"
                    targetCell.Font.Bold = True
                    targetCell.Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlContinuous
                    targetCell.HorizontalAlignment = ha
                    targetCell.VerticalAlignment = va
                Catch ex As Exception
                    If Not targetCell.Worksheet.ProtectContents Then Throw
                End Try
                ExcelStateManager.Sleep()
            End If
        Next
    End Sub
    Private Sub SetBodyFormats(target As IRange)
        Dim toApplyNumberFormat As Boolean = True
        ' Applies number format and alignment to whole worksheet columns.
        For i As Integer = 0 To Me.ResultColumns.Count - 1
            Dim targetColumn As IRange = target.Columns(i + 1)
            If i < target.Columns(0).Count Then
                Dim numberFormat As String = String.Empty
                Dim ha As XlHAlign = XlHAlign.xlHAlignGeneral
                Dim va As XlVAlign = XlVAlign.xlVAlignBottom
                With Me.ResultColumns(i).Column
                    If .ApplySourceFormat Then
                        numberFormat = Me.StartingCell.NumberFormat
                        ha = Me.StartingCell.HorizontalAlignment
                        va = Me.StartingCell.VerticalAlignment
                    End If
                    ' FormatString overrides the starting cell's number format. With neither set,
                    ' an empty format is written.
                    If Not String.IsNullOrWhiteSpace(.FormatString) Then
                        numberFormat = .FormatString
                    End If
                    If .HorizontalAlign <> Configuration.HorizontalAlign.None Then
                        ha = GetXLHorizontalAlignment(.HorizontalAlign)
                    End If
                    If .VerticalAlign <> Configuration.VerticalAlign.None Then
                        va = GetXLVerticalAlignment(.VerticalAlign)
                    End If
                    ' After the first failure on a protected sheet, the remaining columns are
                    ' skipped.
                    If toApplyNumberFormat Then
                        Try
                            targetColumn.NumberFormat = numberFormat
                            targetColumn.HorizontalAlignment = ha
                            targetColumn.VerticalAlignment = va
                            ' A column named VariancePercent gets a three-triangle icon set
                            ' through a workbook macro called AddRangeIconFormatting, so that
                            ' macro must be reachable from the application.
                            If .Name = "VariancePercent" Then
                                targetColumn.Application.Run(
                                    "AddRangeIconFormatting", targetColumn.Address,
                                            XlIconSet.xl3Triangles)
                            End If
                        Catch ex As Exception
                            If Not targetColumn.Worksheet.ProtectContents Then
                                Throw
                            Else
                                toApplyNumberFormat = False
                            End If
                        End Try
                    End If
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' DisplayWidth above zero fixes the width. Otherwise the column is auto-fitted and clamped
    ''' between MinWidth and MaxWidth, with negative values meaning 8.43 and 255. For example, an
    ''' auto-fit of 60 with MaxWidth 40 becomes 40.
    ''' </summary>
    Private Sub SetRangeColumnWidths(target As IRange)
        For i As Integer = 1 To target.ColumnCount
            Dim columnRange As IRange = target.Columns(i)
            Dim column As DBColumn = Me.ResultColumns.Item(i - 1).Column
            If column.DisplayWidth > 0 Then
                columnRange.EntireColumn.ColumnWidth = column.DisplayWidth
            Else
                Dim MinWidth As Double = If(column.MinWidth < 0, 8.43, column.MinWidth)
                Dim MaxWidth As Integer = If(column.MaxWidth < 0, 255, column.MaxWidth)
                ' Columns that hold data are first set to 25, and AutoFit then adjusts from there.
                If columnRange.CountNonBlanksX > 0 Then
                    columnRange.EntireColumn.ColumnWidth = 25
                End If
                columnRange.EntireColumn.AutoFit()
                If column.ApplySourceFormat Then
                    If columnRange.EntireColumn.ColumnWidth < Me.StartingCell.ColumnWidth Then
                        columnRange.EntireColumn.ColumnWidth = Me.StartingCell.ColumnWidth
                    End If
                End If
                If columnRange.EntireColumn.ColumnWidth < MinWidth Then
                    columnRange.EntireColumn.ColumnWidth = MinWidth
                ElseIf columnRange.EntireColumn.ColumnWidth > MaxWidth Then
                    columnRange.EntireColumn.ColumnWidth = MaxWidth
                End If
            End If
        Next
        ' Only the header row height is auto-fitted.
        target.Rows(1).EntireRow.AutoFit()
    End Sub

    Public Overrides Function Delete(worksheet As IWorksheet, Optional clearData As Boolean = True) As Boolean
        ' Removing a drill-down through this object is always refused.
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Works on a clone, so the original configuration's formulas and visibility stay unchanged.
    ''' Note that EvaluateUserValues still changes the Parameters of the passed drill-down.
    ''' </summary>
    Private Shared Function GetComparableDrillDown(dataDrillDown As DataDrilldown) As DrillDown
        Dim drillDown1 As DrillDown = DirectCast(dataDrillDown.XDIFObject.Clone, DrillDown)
        Dim drillDownConnection As Connection = ConnectionManager.GetConnection(drillDown1, dataDrillDown.Arguments)
        dataDrillDown.Parameters.EvaluateUserValues(drillDownConnection.DataProvider.ParameterPrefix)
        Dim paramList As String() = {}
        ' Each formula column's formula is turned into an index-based format string and resolved
        ' against the drill-down's parameters. The column's visibility is then resolved against
        ' the same parameters.
        For Each formulaColumn As Column In (From c As Column In drillDown1.Columns Where Not String.IsNullOrWhiteSpace(c.Formula))
            Dim indexFormatString As String =
                    FormatStringManager.GetIndexBasedFormatString(
                        formulaColumn.Formula, paramList, dataDrillDown.Parameters, drillDownConnection.DataProvider)
            formulaColumn.SetFormula(
                FormatStringManager.ResolveIndexBasedFormatString(
                    indexFormatString, paramList, dataDrillDown.Parameters, DataType.Undefined))
            formulaColumn.ResolveVisibility(dataDrillDown.Parameters, drillDownConnection)
        Next
        Return drillDown1
    End Function
    Private Shared Function GetCompareDrilldown(dataDrillDown1 As DataDrilldown, dataDrillDown2 As DataDrilldown) As DrillDown
        Dim d1 As DrillDown = GetComparableDrillDown(dataDrillDown1)
        Dim d2 As DrillDown = GetComparableDrillDown(dataDrillDown2)
        ' Each side is resolved against its own parameters before the comparison definition is
        ' built.
        Return DrillDown.GetCompareDrilldown(d1, d2)
    End Function

    Public Sub MergeWith(dataDrilldown2 As DataDrilldown)
        Dim compDD As DrillDown = GetCompareDrilldown(Me, dataDrilldown2)
        Dim dt1 As Data.DataTable = Me.DataTableToInsert.Copy() ' First set of Data with Compare1
        Dim keyColumns As New List(Of DataColumn)
        For Each dc1 As DataColumn In dt1.Columns
            ' The first table's value columns are renamed by adding "1" when the comparison
            ' defines a Compare1 column of that name. For example, "Sales" becomes "Sales1".
            Dim firstSetColumn As Column = compDD.Columns.FirstOrDefault(
                Function(c) c.CompareType = CompareType.Compare1 AndAlso c.Name = dc1.ColumnName & "1")
            If firstSetColumn IsNot Nothing Then
                dc1.ColumnName = firstSetColumn.Name
                If dc1.DataType.IsNumericType Then
                    ' A numeric default of 0 means a merged row missing from one side can get 0
                    ' instead of DBNull.
                    dc1.DefaultValue = 0
                End If
            Else
                ' Columns listed as Store become the primary key. Merge uses it to join rows from
                ' both tables that share key values.
                If compDD.Columns.Any(Function(c) c.CompareType = CompareType.Store AndAlso c.Name = dc1.ColumnName) Then
                    keyColumns.Add(dc1)
                End If
            End If
        Next
        dt1.PrimaryKey = keyColumns.ToArray
        Dim dt2 As Data.DataTable = dataDrilldown2.DataTableToInsert.Copy()  ' Second set of Data with compare2
        For Each dc2 As DataColumn In dt2.Columns
            ' Matching second-table columns are renamed by adding "2", but only for comparison
            ' columns of type Value.
            Dim secondSetColumn As Column = compDD.Columns.FirstOrDefault(
                Function(c) c.CompareType = CompareType.Value AndAlso c.Name = dc2.ColumnName & "2")
            If secondSetColumn IsNot Nothing Then
                dc2.ColumnName = secondSetColumn.Name
                If dc2.DataType.IsNumericType Then
                    dc2.DefaultValue = 0
                End If
            End If
        Next
        ' Rows whose key matches an existing row update it. Other rows are added. Columns from dt2
        ' that are not in dt1 are added to the schema.
        dt1.Merge(dt2)
        ' ApplyDefaultSort orders the rows by the primary key, and ToTable stores that order in a
        ' new table.
        dt1.DefaultView.ApplyDefaultSort = True
        dt1 = dt1.DefaultView.ToTable
        Me.DataTableToInsert = dt1
        Me.XDIFObject = compDD
        ' First-drill-down values come first, followed by second-drill-down values not already
        ' present. The setter then runs DistinctArrayValues.
        Me.UserValues = Me.UserValues.Concat(dataDrilldown2.UserValues.Except(Me.UserValues))
        ' Runs last, after the table and XDIFObject have been swapped.
        compDD.AddCompareColumns()
    End Sub
    Public Overloads Sub SaveDefinition(sheetName As String)
        ' The name manager is seeded with the current tick count.
        Dim nameManger As New NameManager(DateTime.Now.Ticks.ToString, Me.Application)
        ' A name is added only when the active sheet is the named sheet. Otherwise nothing
        ' happens.
        If Insight.Configuration.ExcelProviders.Application.ActiveSheet.Name = sheetName Then
            Insight.Configuration.ExcelProviders.Application.ActiveSheet.Names.Add(
            nameManger.DrilldownSheetName, sheetName, DataObject.ForceShowNames)
        End If
    End Sub

    ''' <summary>
    ''' Writes the drill-down (header, records, footer) on the active sheet (the one the Drill Down
    ''' command inserted and named), from the starting cell's address, and formats it.
    ''' </summary>
    Private Function InsertDrilldown(startCell As IRange) As IRange
        Dim footerNeeded As Boolean = FooterRequired()
        ' The shape is placed on the active sheet at the starting cell's address, even if
        ' startCell belongs to another sheet.
        DestinationRange = CreateShape(Application.ActiveSheet.Range(startCell.Address))
        If Not FillRange(DataTableToInsert, True, footerNeeded) Then
            ' A fill failure counts as an error only when there was a footer or at least one row
            ' to write.
            If footerNeeded OrElse DataTableToInsert.Rows.Count > 0 Then Me.RefreshErrorsoccurred = True
        End If
        ApplyStyle()
        Return DestinationRange
    End Function

    Public Overrides Sub ApplyStyle()
        ' Widths are set first, then formats, which re-enter cell values. Hyperlinks come last and
        ' read those values as display text.
        SetRangeColumnWidths(DestinationRange)
        SetFormats(DestinationRange, True, FooterRequired())
        ApplyHyperlinks()
    End Sub

    Protected Overloads Function CreateShape(startingCell As IRange) As IRange
        ' Returns the range the shared DataObject.CreateShape builds for the table, with a header
        ' always and a footer as FooterRequired says.
        Dim autoColumns As Boolean = XDIFObjectBase_AutoGenerateCOlumns.AutoGenerateColumns(XDIFObject)
        Dim hasFooter As Boolean = FooterRequired()
        Return DataObject.CreateShape(startingCell, DataTableToInsert, XDIFObject, ObjectType, True, autoColumns, hasFooter)
    End Function
End Class
End Namespace
