' A modal WinForms dialog that collects a chart definition from the user. It gathers a
' series-names range, an X-axis range, a title, a sort choice, label and quartile flags, and two
' grids of series (Y axis and highlight), checks them against the live Excel workbook, then builds
' and saves a DataChart. The first constructor is for creating a chart; the second loads an
' existing DataChart when the form loads, and keeps its id. Range pickers hide the form and use
' Excel's InputBox. Each grid row holds a 1-based number, a range address, an OLE colour integer
' and a series name in columns 0 to 3, and the RowsAdded handler paints the colour cell.
Imports Fenmetia.Insight.Core
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Windows
Imports ExcelDna.Integration

Public Class CreateChart

    ''' <summary>
    ''' Used for InputBox, ScreenUpdating and the EditSeries dialogs; evaluation and sheet lookups
    ''' go through ExcelProviders.Application instead.
    ''' </summary>
    Private _excelApplication As IApplication
    Private _activeCell As IRange = Nothing
    Private _uniqueId As String
    Private editMode As Boolean = False
    Private _dataChart As DataChart

    Public Property UniqueId() As String
        Get
            ' The first read, if no id was ever assigned, creates one from the current tick count
            ' and keeps it for later reads.
            If _uniqueId Is Nothing Then
                _uniqueId = Date.Now.Ticks.ToString
            End If
            Return _uniqueId
        End Get
        Set(value As String)
            _uniqueId = value
        End Set
    End Property

    Public Sub New(ByVal excelApplication As IApplication)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _excelApplication = excelApplication

    End Sub

    ''' <summary>
    ''' Edit mode: copying the chart's id and setting editMode stops CreateButton_Click from giving
    ''' the chart a new tick-based id.
    ''' </summary>
    Public Sub New(ByVal excelApplication As IApplication, ByVal dc As DataChart)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _excelApplication = excelApplication
        _dataChart = dc
        UniqueId = dc.UniqueId
        editMode = True

    End Sub

    ''' <summary>
    ''' Opens the dialog in create mode only. The result is OK only after a successful save and
    ''' Cancel from the cancel button, and Using disposes the form once it closes.
    ''' </summary>
    Public Shared Function Show() As DialogResult

        ' Display the new form to allow the user to input chart details
        Using cv As New CreateChart(ExcelProviders.Application)

            cv.ShowDialog()
            Return cv.DialogResult
        End Using

    End Function

    ''' <summary>
    ''' One handler serves three buttons, and each button's Tag string picks the target field; a
    ''' button without a Tag would throw on ToString.
    ''' </summary>
    Private Sub ItemRangeButton_Click(sender As Object, e As EventArgs) Handles ItemRangeButton.Click, QuantityRangeButton.Click, ChartTitleButton.Click
        RefEditClick(DirectCast(sender, Button).Tag.ToString)
    End Sub

    ''' <summary>
    ''' Fills the chosen textbox from an Excel selection, then refreshes the error indicator for the
    ''' series-names or X-axis field.
    ''' </summary>
    Private Sub RefEditClick(ByVal tag As String)

        Dim inputRange As IRange = Nothing

        Select Case tag

            Case "item"
                inputRange = GetRange(ItemRangeTextBox)
                validateSeriesNames()

            Case "quantity"
                inputRange = GetRange(QuantityRangeTextBox)
                validateXAxis()

            Case "price", "threshold"

            Case "title"
                inputRange = GetRange(ChartTitleTextBox)

            Case Else
                XDIFMsgBox.ShowMsg("Tag not recognised.")

        End Select

    End Sub

    ''' <summary>
    ''' Returns the selected range, or Nothing on cancel or non-range input. The textbox's current
    ''' text is the InputBox default, so an existing address is offered again.
    ''' </summary>
    Private Function GetRange(ByVal associatedTextbox As System.Windows.Forms.TextBox) As IRange
        Dim selectedRange As IRange = Nothing
        Dim result As Object

        Dim appScreenUpdating As Boolean

        With _excelApplication
            ' The original ScreenUpdating value is saved so it can be restored afterwards; it is
            ' forced on so the user can see the sheet while selecting.
            appScreenUpdating = .ScreenUpdating()
            If Not appScreenUpdating Then .ScreenUpdating = True
            ' Opacity 0 hides the dialog without closing it, so the user can reach the worksheet
            ' behind it.
            Me.Opacity = 0

            result = .InputBox("Select a Range", associatedTextbox.Text)

            Dim displayText As String
            ' Excel's InputBox returns the Boolean False when cancelled, so the textbox keeps its
            ' old text.
            If TypeOf result Is Boolean Then
                ' Do nothing on cancel
            Else
                If TypeOf result Is IRange Then
                    Dim resultRange As IRange = DirectCast(result, IRange)
                    displayText = GetRangeString(resultRange)
                    selectedRange = resultRange
                Else
                    ' Input that is not a range, such as typed text, is written back as plain text
                    ' and no range is returned.
                    displayText = result.ToString
                End If
                associatedTextbox.Text = displayText
            End If

            Me.Opacity = 100
            .ScreenUpdating = appScreenUpdating

            associatedTextbox.Focus()

        End With

        Return selectedRange
    End Function

    ''' <summary>
    ''' Builds an absolute A1 address and adds the sheet name only when the range's sheet is not the
    ''' active sheet. Embedded quotes are doubled, e.g. B2:B5 on sheet Bob's gives
    ''' 'Bob''s'!$B$2:$B$5, while the same range on the active sheet gives $B$2:$B$5. Sheets are
    ''' compared by name only.
    ''' </summary>
    Private Function GetRangeString(ByVal range As IRange) As String
        With range
            If .Worksheet.Name <> ExcelProviders.Application.ActiveSheet.Name Then
                Return "'" & .Worksheet.Name.Replace("'", "''") & "'!" & .Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1, External:=False, RelativeTo:=Nothing)
            Else
                Return .Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1, External:=False, RelativeTo:=Nothing)
            End If
        End With
    End Function

    ''' <summary>
    ''' Reports every failure by throwing an ArgumentException whose message CreateButton_Click
    ''' shows to the user, and returns True only when all checks pass. The checks run in order:
    ''' required fields, range types, equal sizes, duplicate names, blank names, contiguity, then
    ''' sort choice.
    ''' </summary>
    Private Function ValidateControl(ByVal chartItemRange As Object, ByVal chartQuantityRange As Object, ByVal chartPriceRanges As List(Of Object)) As Boolean
        Dim valid As Boolean

        ' chartPriceRanges has one entry per Y-axis grid row, so at least one Y-axis series is
        ' required; the title is optional.
        If String.IsNullOrEmpty(ItemRangeTextBox.Text) Or String.IsNullOrEmpty(QuantityRangeTextBox.Text) Or chartPriceRanges.Count = 0 Then
            Throw New ArgumentException("Unable to create the chart as not enough information has been provided." & Environment.NewLine & Environment.NewLine &
                                        "To create a chart you must select the following:" & Environment.NewLine & Environment.NewLine &
                                        "   • Series Names" & Environment.NewLine &
                                        "   • X Axis Range" & Environment.NewLine &
                                        "   • Sort Sequence" & Environment.NewLine &
                                        "   • Y Axis Range (at least one).")
        End If

        ' Each argument must have evaluated to a range; text that is not an address evaluates to
        ' some other value and fails here.
        If TypeOf chartItemRange Is IRange AndAlso TypeOf chartQuantityRange Is IRange AndAlso chartPriceRanges.TrueForAll(Function(p) TypeOf p Is IRange) Then
            ' Every range must have the same cell count, e.g. A2:A6, B2:B6 and C2:C6 (5 cells
            ' each) pass, but a price range of C2:C5 (4 cells) throws.
            valid =
                    DirectCast(chartItemRange, IRange).Cells.Count = DirectCast(chartQuantityRange, IRange).Cells.Count AndAlso
                                chartPriceRanges.Count > 0 AndAlso
                                chartPriceRanges.TrueForAll(Function(p) DirectCast(p, IRange).Cells.Count = DirectCast(chartItemRange, IRange).Cells.Count)

            If Not valid Then
                Throw New ArgumentException("Please ensure all ranges are the same size.")
            End If

        Else
            Throw New ArgumentException("Please ensure item, quantity and prices are valid ranges")
        End If

        ' Validate that there are no duplicate names
        Dim uniques = From i In DirectCast(chartItemRange, IRange).Cells
                      Group By key = i.Value(XlRangeValueDataType.xlRangeValueDefault) Into g = Group
                      Where g.Count > 1

        ' Cells are grouped by value and any group larger than one is a duplicate, e.g. North,
        ' South, North gives a North group of 2. Two empty cells also group together, so they are
        ' reported here rather than by the blank check.
        If uniques.Count > 0 Then
            valid = False
            Throw New ArgumentException("Duplicate names have been found in your series names range. Please ensure that all series names are unique.")
        End If

        ' Validate that there are no empty cells
        Dim emptyValues = From i In DirectCast(chartItemRange, IRange).Cells
                          Where String.IsNullOrEmpty(i.Value(XlRangeValueDataType.xlRangeValueDefault))

        ' A series-names range with one empty cell passes the duplicate check but is rejected
        ' here.
        If emptyValues Is Nothing OrElse emptyValues.Count > 0 Then
            valid = False
            Throw New ArgumentException("Blank items have been found in your item list. Please ensure you have selected valid data.")
        End If

        ' Validate that all ranges are contiguous
        If Not DirectCast(chartItemRange, IRange).Areas.Count = 1 OrElse Not DirectCast(chartQuantityRange, IRange).Areas.Count = 1 OrElse Not chartPriceRanges.TrueForAll(Function(r) DirectCast(r, IRange).Areas.Count = 1) Then
            ' Reached when any range has more than one area, e.g. a multi-selection such as
            ' A1:A3,A5:A6, which can still have matching cell counts.
            valid = False
            Throw New ArgumentException("Please ensure all ranges are contiguous.")
        End If

        ' Create mode preselects index 0 on load, so this mainly matters if the selection is
        ' cleared later.
        If SortComboBox.SelectedItem Is Nothing Then
            Throw New ArgumentException(My.Resources.MissingSortMethodErrorMsg)
        End If

        Return valid

    End Function

    ''' <summary>
    ''' Column 1 holds the address text. A value that does not evaluate to a range fails the
    ''' DirectCast, and the click handler's Catch shows that error. Highlight rows are not covered
    ''' by ValidateControl, so they are first checked here.
    ''' </summary>
    Private Function GetRowSeriesRange(row As DataGridViewRow) As IRange
        Dim rangeAddress = row.Cells(1).Value
        Return DirectCast(ExcelProviders.Application.Evaluate(rangeAddress.ToString), IRange)
    End Function

    ''' <summary>
    ''' Column 2 holds an OLE colour integer. Missing or unparsable values fall back to RGB(255, 0,
    ''' 0), which VB computes as 255 + 0*256 + 0*65536 = 255 (red).
    ''' </summary>
    Private Function GetRowSeriesColour(row As DataGridViewRow) As Integer
        Dim seriesColour = row.Cells(2).Value
        Dim iColour As Integer
        If seriesColour IsNot Nothing Then
            If Not Integer.TryParse(seriesColour.ToString, iColour) Then
                iColour = RGB(255, 0, 0)
            End If
        Else
            iColour = RGB(255, 0, 0)
        End If

        Return iColour
    End Function

    ''' <summary>
    ''' A name that evaluates to a range is kept as a range, which links the series name to the
    ''' sheet; anything else is kept as the raw text. Column 3 must not be Nothing or ToString
    ''' throws.
    ''' </summary>
    Private Function GetRowSeriesName(row As DataGridViewRow) As Object
        Dim rawSeriesName = row.Cells(3).Value
        Dim seriesName = ExcelProviders.Application.Evaluate(rawSeriesName.ToString)

        ' Series name should never be nothing regardless of user input
        If TypeOf seriesName Is IRange Then
            seriesName = DirectCast(seriesName, IRange)
        Else
            ' Series name of a blank string causes the column header to contain N/A, a single space keeps it blank without generating errors in Excel
            If String.IsNullOrEmpty(rawSeriesName.ToString()) Then
                seriesName = " "
            Else
                seriesName = rawSeriesName.ToString()
            End If
        End If

        Return seriesName
    End Function

    ''' <summary>
    ''' Evaluates every field, validates, collects both grids, then builds and saves the DataChart.
    ''' Any exception, including validation messages, is shown and leaves the form open for
    ''' correction.
    ''' </summary>
    Private Sub CreateButton_Click(sender As System.Object, e As System.EventArgs) Handles CreateButton.Click
        Try
            ' Addresses evaluate to ranges; other text yields non-range values that
            ' ValidateControl rejects.
            Dim chartItemRange = ExcelProviders.Application.Evaluate(ItemRangeTextBox.Text)
            Dim chartQuantityRange = ExcelProviders.Application.Evaluate(QuantityRangeTextBox.Text)
            Dim priceRanges As New List(Of Object)
            For Each gridRow As System.Windows.Forms.DataGridViewRow In DataGridView1.Rows
                ' Only the Y-axis grid is gathered for validation, and each row's address cell
                ' must hold a value.
                priceRanges.Add(ExcelProviders.Application.Evaluate(gridRow.Cells(1).Value.ToString))
            Next
            ' A title that is a range reference stays a range; literal text is used as is, and
            ' empty text becomes a single space, as with series names.
            Dim chartTitle = ExcelProviders.Application.Evaluate(ChartTitleTextBox.Text)
            If Not TypeOf chartTitle Is IRange Then
                If String.IsNullOrEmpty(ChartTitleTextBox.Text) Then
                    chartTitle = " "
                Else
                    chartTitle = ChartTitleTextBox.Text
                End If
            End If

            If ValidateControl(chartItemRange, chartQuantityRange, priceRanges) Then

                ' Y Axis and Highlight Series
                Dim yAxisSeriesColours = New List(Of Integer)
                Dim yAxisSeriesRanges = New List(Of IRange)
                Dim yAxisSeriesNames = New List(Of Object)
                For Each gridRow As System.Windows.Forms.DataGridViewRow In DataGridView1.Rows
                    yAxisSeriesRanges.Add(GetRowSeriesRange(gridRow))
                    yAxisSeriesColours.Add(GetRowSeriesColour(gridRow))
                    yAxisSeriesNames.Add(GetRowSeriesName(gridRow))
                Next

                Dim highlightSeriesColours = New List(Of Integer)
                Dim hightlightSeriesRanges = New List(Of IRange)
                Dim highlightSeriesNames = New List(Of Object)
                For Each gridRow As System.Windows.Forms.DataGridViewRow In DataGridView2.Rows
                    hightlightSeriesRanges.Add(GetRowSeriesRange(gridRow))
                    highlightSeriesColours.Add(GetRowSeriesColour(gridRow))
                    highlightSeriesNames.Add(GetRowSeriesName(gridRow))
                Next

                Dim sortCode = Me.GetSortCode

                ' A new chart gets a fresh tick-based id here; in edit mode the id copied from the
                ' loaded chart is kept.
                If Not editMode Then
                    Me.UniqueId = Date.Now.Ticks.ToString()
                End If

                ' Create a code version - used for checking workbooks as DLLs may change due to user updates.
                ' Need to strip the build and revision number to allow minor fixes without the warning, but check for significant version differences which may break links.
                Dim insightVersion As String = My.Application.Info.Version.ToString().Split("."c).First()

                ' Save and create the object
                Dim chart As New DataChart(UniqueId, chartItemRange, chartQuantityRange, yAxisSeriesRanges, yAxisSeriesColours,
                                           QuartileCheckBox.Checked, chartTitle, yAxisSeriesNames, hightlightSeriesRanges, highlightSeriesColours, highlightSeriesNames, sortCode, LabelsCheckBox.Checked, insightVersion)
                chart.Save()
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Close()

            End If

        Catch ex As Exception
            ' The message box may take focus, so focus is returned to the dialog for further
            ' edits.
            XDIFMsgBox.ShowEx(ex)
            Me.Focus()

            ' Any invalid data stops the close of the form and allows the user to continue changing values
        End Try
    End Sub

    ''' <summary>
    ''' Edit mode fills every control from the chart; create mode only defaults the sort choice to
    ''' the first entry.
    ''' </summary>
    Private Sub CreateChart_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ChartTitleTextBox.Focus()

        If Not _dataChart Is Nothing Then
            LoadData()
        Else
            SortComboBox.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Reverses GetSortCode: "A" gives 0, "D" gives 1 and any other code, such as "M", gives 2.
    ''' This matches only if the combo box lists Ascending first and Descending second.
    ''' </summary>
    Private Function GetSortIndex(ByVal sortCode As String) As Integer
        Dim index As Integer = 0
        Select Case sortCode
            Case "A"
                index = 0
            Case "D"
                index = 1
            Case Else
                index = 2
        End Select
        Return index
    End Function

    ''' <summary>
    ''' A range title is shown as its address. Otherwise the stored value is evaluated through Excel
    ''' again and shown in its string form, and a whitespace-only result, such as the single-space
    ''' placeholder, is trimmed to empty.
    ''' </summary>
    Private Function GetChartTitleString(chartTitle As Object) As String
        If TypeOf chartTitle Is IRange Then
            Return GetRangeString(DirectCast(chartTitle, IRange))
        Else
            Dim evaluatedTitle As Object
            evaluatedTitle = ExcelProviders.Application.Evaluate(chartTitle.ToString)
            Dim title As String
            title = evaluatedTitle.ToString
            If String.IsNullOrWhiteSpace(title) Then
                title = title.Trim()
            End If
            Return title

        End If
    End Function

    ''' <summary>
    ''' Rebuilds the form from _dataChart, mirroring how CreateButton_Click reads it, so a saved
    ''' chart can be reopened, changed and saved under the same id.
    ''' </summary>
    Private Sub LoadData()
        ' Sets the form contents from the previously entered data
        With _dataChart

            ' Copy the formula for the data sets
            ChartTitleTextBox.Text = GetChartTitleString(.ChartTitle)

            ' Copy the reference address for ranges
            ItemRangeTextBox.Text = GetRangeString(.ItemRange)

            QuantityRangeTextBox.Text = GetRangeString(.QuantityRange)

            LabelsCheckBox.Checked = .ShowLabels
            QuartileCheckBox.Checked = .HasQuartiles

            ' set the sort sequence
            Me.SortComboBox.SelectedIndex = GetSortIndex(.SortCode)

            ' ---- Y Axis Series ----
            For i = 0 To .PriceRanges.Count - 1

                ' Add a datarow
                Dim rowString(3) As String
                ' Column 0 is the 1-based row number, which DeleteYAxisRange keeps sequential.
                rowString(0) = (i + 1).ToString
                rowString(1) = GetRangeString(.PriceRanges(i))
                ' The colour is stored as integer text so GetRowSeriesColour can parse it back on
                ' save.
                rowString(2) = .SeriesColours(i).ToString
                rowString(3) = GetChartTitleString(.SeriesNames.Item(i))
                ' Adding the row raises RowsAdded, which also colours the cell and selects the new
                ' row.
                DataGridView1.Rows.Add(CType(rowString, Object()))

                ' Move the colour to the colour column
                Dim color As System.Drawing.Color = System.Drawing.ColorTranslator.FromOle(.SeriesColours(i))
                ' FromOle reads the integer as an OLE (BGR) colour, e.g. 255 is red. Making the
                ' fore colour match the back colour hides the number so the cell shows only the
                ' colour.
                Dim dataGridViewCell As System.Windows.Forms.DataGridViewTextBoxCell = DirectCast(DataGridView1.Rows(DataGridView1.RowCount - 1).Cells(2), System.Windows.Forms.DataGridViewTextBoxCell)
                dataGridViewCell.Style.BackColor = color
                dataGridViewCell.Style.ForeColor = color
                dataGridViewCell.Style.SelectionBackColor = color
                dataGridViewCell.Style.SelectionForeColor = color

            Next

            ' ---- Highlight Series ----
            For i = 0 To .HighlightRanges.Count - 1

                ' Add a datarow
                Dim rowString(3) As String
                ' Same row layout as the Y-axis grid, filled from the highlight lists at the same
                ' index.
                rowString(0) = (i + 1).ToString
                rowString(1) = GetRangeString(.HighlightRanges(i))
                rowString(2) = .HighlightColours(i).ToString
                rowString(3) = GetChartTitleString(.HighlightSeriesNames.Item(i))
                DataGridView2.Rows.Add(CType(rowString, Object()))

                ' Move the colour to the colour column
                Dim color As System.Drawing.Color = System.Drawing.ColorTranslator.FromOle(.HighlightColours(i))

                ' Cell 2 is painted the same way as in the Y-axis loop.
                Dim dataGridViewCell As System.Windows.Forms.DataGridViewTextBoxCell = DirectCast(DataGridView2.Rows(DataGridView2.RowCount - 1).Cells(2), System.Windows.Forms.DataGridViewTextBoxCell)
                dataGridViewCell.Style.BackColor = color
                dataGridViewCell.Style.ForeColor = color
                dataGridViewCell.Style.SelectionBackColor = color
                dataGridViewCell.Style.SelectionForeColor = color

            Next

        End With

    End Sub

    ''' <summary>
    ''' "M" is returned when nothing is selected or the text is neither Ascending nor Descending;
    ''' GetSortIndex maps these codes back to positions.
    ''' </summary>
    Private Function GetSortCode() As String
        Dim sortCode As String = "M"
        If SortComboBox.SelectedItem IsNot Nothing Then
            Select Case SortComboBox.SelectedItem.ToString
                Case "Ascending"
                    sortCode = "A"
                Case "Descending"
                    sortCode = "D"
                Case Else
                    sortCode = "M"
            End Select

        End If
        Return sortCode
    End Function

#Region "Y Axis Code"

    ''' <summary>
    ''' Hides the form, asks EditSeries for a new series and appends it to the given grid. The limit
    ''' ChartHelpers.MaximumSeries applies to each grid separately.
    ''' </summary>
    Private Sub AddYAxisRange(gridview As DataGridView)

        Me.Opacity = 0
        Try

            Dim priceCount As Integer = gridview.RowCount

            ' Check that we have enough room for an additional price
            If priceCount < ChartHelpers.MaximumSeries Then

                ' Define data sets used as row data
                Dim rowString(3) As String

                ' Define the number of the row to be added
                rowString(0) = (priceCount + 1).ToString

                Dim editSeriesDiag As New EditSeries(_excelApplication)

                ' A result of Nothing means the user gave no series, so the grid is left
                ' unchanged.
                Dim row = editSeriesDiag.ShowAndReturnObject()
                ' The dialog is disposed right after its result is read, before that result is
                ' used.
                editSeriesDiag.Dispose()
                If row IsNot Nothing Then
                    rowString(1) = row.SeriesRange
                    rowString(2) = row.SeriesColour.ToString
                    ' A blank name gets a default from the new row's position, e.g. a third Y-axis
                    ' row gives "Y Axis Series3" and a third highlight row gives "Y Axis Highlight
                    ' Series3".
                    rowString(3) = GetSeriesName(row.SeriesName, priceCount, (gridview Is DataGridView2))
                    ' Adding the row raises RowsAdded, which paints the colour cell and selects
                    ' the new row.
                    gridview.Rows.Add(rowString(0), rowString(1), rowString(2), rowString(3))
                End If
            Else
                ' Display a warning message
                XDIFMsgBox.ShowMsg("A variable width curve may only have a maximum of " & ChartHelpers.MaximumSeries & " cost/revenue ranges or highlight ranges.")

            End If
        Catch e As Exception
            XDIFMsgBox.ShowEx(e)
        Finally
            Me.Opacity = 100
        End Try

    End Sub

    ''' <summary>
    ''' Only null, empty or whitespace-only names are replaced; the number is index + 1.
    ''' </summary>
    Private Function GetSeriesName(name As String, index As Integer, isHighlight As Boolean) As String
        Dim newName = name

        If String.IsNullOrWhiteSpace(newName) Then
            If Not isHighlight Then
                newName = "Y Axis Series" & (index + 1)
            Else
                newName = "Y Axis Highlight Series" & (index + 1)
            End If
        End If

        Return newName
    End Function

    ''' <summary>
    ''' Edits the first selected row only and returns False only when nothing is selected, so
    ''' Edit_Click knows when to repaint the colour cell.
    ''' </summary>
    Private Function EditYAxisRange(gridview As DataGridView) As Boolean
        Dim isExecuted As Boolean = True
        Try

            Dim selectedRows As System.Windows.Forms.DataGridViewSelectedRowCollection = gridview.SelectedRows

            If selectedRows.Count > 0 Then
                Me.Opacity = 0

                Dim editSeriesDiag As New EditSeries(_excelApplication) With {
                    .Text = "Edit Series"
                }

                ' EditSeries is prefilled with the current name, address and colour, in that
                ' order.
                Dim row = editSeriesDiag.ShowAndReturnObject(selectedRows.Item(0).Cells(3).Value.ToString, selectedRows.Item(0).Cells(1).Value.ToString, selectedRows.Item(0).Cells(2).Value.ToString)
                editSeriesDiag.Dispose()

                If row IsNot Nothing Then
                    'Update the grid
                    selectedRows.Item(0).Cells(1).Value = row.SeriesRange
                    ' The colour is written back as an integer, not text;
                    ' SetDataGridViewRowColour's CInt accepts either.
                    selectedRows.Item(0).Cells(2).Value = row.SeriesColour
                    ' The default name takes its number from the selected row
                    ' that is being updated.
                    selectedRows.Item(0).Cells(3).Value = GetSeriesName(row.SeriesName, selectedRows.Item(0).Index, (gridview Is DataGridView2))
                End If
            Else
                isExecuted = False
                XDIFMsgBox.ShowMsg("Please select an item to edit.")
            End If

        Catch e As Exception
            XDIFMsgBox.ShowEx(e)
        Finally
            Me.Opacity = 100
            Me.Focus()
        End Try

        Return isExecuted

    End Function

    ''' <summary>
    ''' Removes every selected row, then renumbers column 0. Names given by default keep the numbers
    ''' they were created with.
    ''' </summary>
    Private Sub DeleteYAxisRange(gridview As DataGridView)
        'remove selected rows

        Dim row As DataGridViewRow
        Dim selectedRows As System.Windows.Forms.DataGridViewSelectedRowCollection = gridview.SelectedRows

        If selectedRows.Count > 0 Then

            ' Remove the rows
            For Each row In selectedRows
                gridview.Rows.Remove(row)
            Next

            ' Renumber the remaining rows
            Dim count As Integer = 1
            ' Example: deleting row 2 of rows 1, 2, 3 leaves the old row 3 renumbered as 2.
            For Each row In gridview.Rows
                row.Cells(0).Value = count.ToString
                count += 1
            Next
        Else
            XDIFMsgBox.ShowMsg("Please select an item to remove.")
            Me.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Tab 0 targets the Y-axis grid and any other tab targets the highlight grid; Edit and Delete
    ''' use the same rule.
    ''' </summary>
    Private Sub Add_Click(sender As System.Object, e As System.EventArgs) Handles AddButton.Click
        If TabControl1.SelectedIndex = 0 Then
            AddYAxisRange(DataGridView1)
        Else
            AddYAxisRange(DataGridView2)
        End If

    End Sub

    ''' <summary>
    ''' Editing a row changes its colour value without raising RowsAdded, so the colour cell is
    ''' repainted here.
    ''' </summary>
    Private Sub Edit_Click(sender As System.Object, e As System.EventArgs) Handles EditButton.Click
        If TabControl1.SelectedIndex = 0 Then
            If EditYAxisRange(DataGridView1) Then
                ' Fix color
                SetDataGridViewRowColour(DataGridView1, DataGridView1.SelectedRows(0).Index)
            End If
        ElseIf EditYAxisRange(DataGridView2) Then

            ' Fix color
            SetDataGridViewRowColour(DataGridView2, DataGridView2.SelectedRows(0).Index)
        End If
    End Sub

    Private Sub Delete_Click(sender As System.Object, e As System.EventArgs) Handles DeleteButton.Click
        If TabControl1.SelectedIndex = 0 Then
            DeleteYAxisRange(DataGridView1)
        Else
            DeleteYAxisRange(DataGridView2)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Setting DialogResult to Cancel is what Show returns to its caller.
    ''' </summary>
    Private Sub CancelButton_Click(sender As System.Object, e As System.EventArgs) Handles CancelFormButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' Blank text returns False without asking Excel; otherwise the text counts as a range only if
    ''' Excel evaluates it to one.
    ''' </summary>
    Private Shared Function isRange(ByVal text As String) As Boolean

        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim evaluated As Object = ExcelProviders.Application.Evaluate(text)
        If TypeOf evaluated Is IRange Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' When the entered cell edits through a combo box, sending F4 opens its drop-down straight
    ''' away; the editor type is compared by its full type name.
    ''' </summary>
    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter
        With DirectCast(sender, DataGridView)
            ' Checks to see if the cell type is a combobox on focus
            If .Item(e.ColumnIndex, e.RowIndex).EditType.ToString = "System.Windows.Forms.DataGridViewComboBoxEditingControl" Then
                ' Opens the ComboBox for entry 
                SendKeys.Send("{F4}")
            End If
        End With
    End Sub

#Region "Validation Code"

    ''' <summary>
    ''' An empty error string clears the provider's icon next to the label, and any other string
    ''' shows it.
    ''' </summary>
    Private Sub validateSeriesNames()
        If isRange(ItemRangeTextBox.Text) Then
            SeriesNamesErrorProvider.SetError(SeriesNamesLabel, String.Empty)
        Else
            SeriesNamesErrorProvider.SetError(SeriesNamesLabel, "Please select a range for Series Names.")

        End If
    End Sub

    ''' <summary>
    ''' Also bound to CreateButton.Click, so a create attempt refreshes the error indicators
    ''' alongside CreateButton_Click.
    ''' </summary>
    Private Sub ItemRangeTextBox_Leave(sender As Object, e As EventArgs) Handles ItemRangeTextBox.Leave, CreateButton.Click
        validateSeriesNames()
    End Sub

    ''' <summary>
    ''' Same pattern as validateSeriesNames, for the X-axis (quantity) field.
    ''' </summary>
    Private Sub validateXAxis()
        If isRange(QuantityRangeTextBox.Text) Then
            XAxisErrorProvider.SetError(XAxisLabel, String.Empty)
        Else
            XAxisErrorProvider.SetError(XAxisLabel, "Please select a range for Quantities.")

        End If
    End Sub

    ''' <summary>
    ''' Also runs on CreateButton.Click, like the series-names check.
    ''' </summary>
    Private Sub QuantityRangeTextBox_Leave(sender As Object, e As EventArgs) Handles QuantityRangeTextBox.Leave, CreateButton.Click
        validateXAxis()
    End Sub

    ''' <summary>
    ''' Shares its message resource with the sort check in ValidateControl.
    ''' </summary>
    Private Sub validateSortMethod()
        If SortComboBox.SelectedItem Is Nothing Then
            SortSequenceErrorProvider.SetError(SortLabel, My.Resources.MissingSortMethodErrorMsg)
        Else
            SortSequenceErrorProvider.SetError(SortLabel, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Also runs on CreateButton.Click, like the other field checks.
    ''' </summary>
    Private Sub SortComboBox_Leave(sender As Object, e As EventArgs) Handles SortComboBox.Leave, CreateButton.Click
        validateSortMethod()
    End Sub

#End Region

    ''' <summary>
    ''' Every row added to either grid, whether loaded, added or edited, has its colour cell painted
    ''' and becomes the only selected row, so Edit and Delete act on it.
    ''' </summary>
    Private Sub DataGridView_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles DataGridView1.RowsAdded, DataGridView2.RowsAdded

        Dim gridView = DirectCast(sender, DataGridView)

        ' Set last colour
        SetDataGridViewRowColour(gridView, e.RowIndex)

        ' Select new row
        gridView.ClearSelection()
        ' e.RowIndex is the first of the added rows, which is the only one when rows are added one
        ' at a time.
        gridView.Rows(e.RowIndex).Selected = True

    End Sub

    ''' <summary>
    ''' Column 2 must hold a value CInt can convert; it is read as an OLE colour, painted in all
    ''' four style slots so the text is hidden, and its colour name is set as the tooltip.
    ''' </summary>
    Private Sub SetDataGridViewRowColour(dataGridView As DataGridView, rowIndex As Integer)
        Dim cell As DataGridViewCell = dataGridView.Rows(rowIndex).Cells(2)
        Dim style As DataGridViewCellStyle = cell.Style
        Dim color As System.Drawing.Color = System.Drawing.ColorTranslator.FromOle(CInt(cell.Value))
        style.BackColor = color
        style.ForeColor = color
        style.SelectionBackColor = color
        style.SelectionForeColor = color
        cell.ToolTipText = color.Name
    End Sub

    Private Sub DataGridView1_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridView1.SelectionChanged

    End Sub

End Class
