' Builds or rebuilds a stepped stacked-area chart in which each visible item becomes a band whose
' width is its share of the visible quantity and whose stacked height is the sum of its price
' series. Scatter series are added for item labels, the x-axis end labels and, optionally, four
' quartile captions. BuildCurveChart saves worksheet names over the user's ranges, validates them,
' finds or creates the chart and its xdif..._Chart worksheet, then fills that worksheet with
' formula blocks placed one after another by GetNextBlankCell. The blocks feed each other in a
' fixed order: original data, sequence control that filters and sorts, ordered data, highlight
' lists, two-rows-per-item display columns for the main set and for each highlight, and scatter
' labels. Block placement reads Application.ActiveSheet, so the chart worksheet has to stay active
' from GetChartWorksheetName onward, and the series-name cells written in one build are read back
' by DeleteInsightSeries in the next.
Imports Fenmetia.Insight.Core
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Configuration.ExcelGlobals
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Windows
Imports Fenmetia.Insight.Core.GeneralHelpers
Imports Fenmetia.Insight.Core.ExcelHelpers
Imports Fenmetia.Insight.Configuration.ExcelProviders

''' <summary>
''' Every member is Shared and works through the Excel Application object, so the class keeps no
''' per-chart state between calls; all state lives on the chart worksheet and in the chart itself.
''' </summary>
Public Class CurveChart
    Private Const font As String = "Arial"
    Private Const axisLabelSize As Integer = 10
    Private Const labelFontSize As Integer = 8
    ''' <summary>
    ''' Largest item count and the row count of every per-item column. Validate rejects more items,
    ''' while CopySourceData and PrintOriginalData use the literal 49 (total - 1) for the last row,
    ''' so these must change together. Display blocks pass 100 because each item takes two rows
    ''' there.
    ''' </summary>
    Private Const total As Integer = 50
    Private Const XAxisName As String = "B17"
    ''' <summary>
    ''' LabelsName and ErrorBarLabels are fixed cells on the chart worksheet; the texts written one
    ''' column to their right name the label and quartile scatter series, and GetInsightSeriesNames
    ''' looks for exactly those texts.
    ''' </summary>
    Private Const LabelsName As String = "B18"
    Private Const ErrorBarLabels As String = "B19"
    ''' <summary>
    ''' SeriesNames and HightlightSeriesNames are written by PrintInsightSeriesNames and read back
    ''' from the same addresses by DeleteInsightSeries on the next build, so moving either one stops
    ''' the earlier build's series from being found and removed.
    ''' </summary>
    Private Const SeriesNames As String = "B21"
    Private Const HightlightSeriesNames As String = "D21"
    Private Const Version As String = "C2"
    ''' <summary>
    ''' Colour index shared by the quartile captions, the dashed quartile gridlines and the
    ''' plot-area border when quartiles are shown.
    ''' </summary>
    Private Const LineColourIndex As Integer = 16
    ''' <summary>
    ''' RGB packs the three components into one integer, the form given to the Font.Color of the
    ''' title, the value-axis labels and the scatter data labels.
    ''' </summary>
    Private Shared textColour As Integer = RGB(0, 0, 153)

    ''' <summary>
    ''' Number of series columns every block lays out, whatever the number of price or highlight
    ''' ranges. The INDEX column numbers used against the original and ordered tables, 6 + i for
    ''' series i and 7 + MaximumSeries for the totals, depend on it.
    ''' </summary>
    Friend Shared ReadOnly Property MaximumSeries As Integer
        Get
            Return ChartHelpers.MaximumSeries
        End Get
    End Property

    ''' <summary>
    ''' editMode is handed on to SetCategoryAxis and CreateErrorBars. Several locals below receive
    ''' ByRef outputs whose names describe something else; the comments at the PrintOriginalData and
    ''' PrintSequencedData calls give what each one actually holds, and the later formulas depend on
    ''' that mapping.
    ''' </summary>
    Public Shared Sub BuildCurveChart(dataChart As DataChart, Optional ByVal editMode As Boolean = False)
        ' The Finally block calls RestoreFromManual, so it runs whether the build completes or
        ' throws.
        Dim manager As New ExcelStateManager
        Try
            manager.SetToManual()

            ' Captured before GetChartWorksheetName activates the chart worksheet, so this is the
            ' sheet the user was on; its Parent supplies the workbook and it is passed to
            ' SetChartTitle.
            Dim currentSheet As IWorksheet = Application.ActiveSheet

            Dim itemRangeAddress As String = dataChart.ItemRange.Address(True, True, XlReferenceStyle.xlA1, True)

            Dim priceSeriesCount As Integer = 0

            Dim nameManager As New NameManager(dataChart.UniqueId, Application)

            ' Each call adds a name on nameManager.Worksheet and returns it qualified with that
            ' sheet, ready for use inside INDEX formulas on the chart worksheet, so the copied
            ' data follows the user's ranges when their values change.
            Dim mainItemRangeName As String = SaveRangeName(dataChart.ItemRange, nameManager.Worksheet, nameManager.ChartItemRangeName)
            Dim mainQuantityRangeName As String = SaveRangeName(dataChart.QuantityRange, nameManager.Worksheet, nameManager.ChartQuantityRangeName)

            Dim pricesRangeNameList As New List(Of String)
            For priceSeriesCount = 0 To dataChart.PriceRanges.Count - 1
                ' Price and highlight names get a two-digit suffix from their 1-based position, so
                ' the third price range is saved as ChartPriceRangeName followed by 03.
                Dim priceRangeName As String = SaveRangeName(dataChart.PriceRanges.Item(priceSeriesCount), nameManager.Worksheet, nameManager.ChartPriceRangeName, priceSeriesCount + 1, "00")
                pricesRangeNameList.Add(priceRangeName)
            Next

            ' One external A1 address per cell; Validate works on the counts of these lists and
            ' evaluates the quantity addresses, and PrintOriginalData uses the number of price
            ' lists to decide which series slots receive data.
            Dim itemList As List(Of String) = GetRangeAddressList(dataChart.ItemRange)
            Dim quantityList As List(Of String) = GetRangeAddressList(dataChart.QuantityRange)

            Dim priceList As New List(Of List(Of String))
            For Each Range As IRange In dataChart.PriceRanges
                priceList.Add(GetRangeAddressList(Range))
            Next

            Dim highlightQuantityCount As Integer = 0

            Dim highlightSeriesNames As New List(Of String)

            For highlightQuantityCount = 0 To dataChart.HighlightRanges.Count - 1
                Dim highlightSeriesRangeName As String = SaveRangeName(dataChart.HighlightRanges(highlightQuantityCount), nameManager.Worksheet, nameManager.ChartHighlightRangeName, highlightQuantityCount + 1, "00")
                highlightSeriesNames.Add(highlightSeriesRangeName)
            Next

            ' Validation runs before the chart or chart worksheet is touched, so a rejected
            ' selection leaves the existing chart and its data sheet as they were.
            Validate(itemList, quantityList, priceList, dataChart.HasQuartiles, dataChart.HighlightRanges.Count)

            ' GetChart runs while the user's sheet is still active, so a chart created here is
            ' placed on that sheet; the chart worksheet becomes active only in the next call.
            Dim chart As IChart = GetChart(dataChart.UniqueId)
            Dim chartWorksheetName As String = GetChartWorksheetName(dataChart.UniqueId, currentSheet.Parent)

            ' Must run before the clear below: DeleteInsightSeries reads the previous build's
            ' series names from the fixed name cells on the chart worksheet, which is the active
            ' sheet at this point.
            DeleteInsightSeries(chart)

            ' Clearing the used range lets GetNextBlankCell lay every block out again from an
            ' emptied sheet rather than after the previous build's content.
            currentSheet.Parent.Worksheets(chartWorksheetName).UsedRange.Clear()

            ' The admin headings sit relative to this cell: ADMIN two rows above, then Version,
            ' Sequence Code and Scaling on successive rows, each value one column to the right.
            Dim firstorderedData As IRange = GetNextBlankCell(False)

            Dim headersRange As IRange = firstorderedData.Offset(-2, 0)
            headersRange.Formula = "ADMIN"

            Dim versionNumberRange As IRange = headersRange.Offset(1, 0)
            versionNumberRange.Formula = "Version"

            Dim versionNumberValueRange As IRange = versionNumberRange.Offset(0, 1)
            versionNumberValueRange.Formula = My.Application.Info.Version.ToString

            Dim sequenceCodeRange As IRange = versionNumberRange.Offset(1, 0)
            sequenceCodeRange.Formula = "Sequence Code"

            Dim sequenceCodeValueRange As IRange = sequenceCodeRange.Offset(0, 1)
            ' The sort code drives CreateSelectedSequence: A orders visible items by ascending
            ' total, D by descending total, and any other code keeps their sheet order.
            sequenceCodeValueRange.Formula = dataChart.SortCode

            Dim scaleHeadingRange As IRange = sequenceCodeRange.Offset(1, 0)
            scaleHeadingRange.Formula = "Scaling"

            Dim scaleValueRange As IRange = scaleHeadingRange.Offset(0, 1)
            ' Scaling is the full width of the x axis; each visible item's width is its share of
            ' this value, so with 10000 an item holding a quarter of the visible quantity is 2500
            ' wide.
            scaleValueRange.Formula = "10000"

            firstorderedData = GetNextBlankCell(False)
            Dim qx1 As IRange = Nothing
            Dim qy1 As IRange = Nothing
            ' PrintQuartiles returns the 40% cell in qx1 and the Max cell of the Y Axis row in
            ' qy1; both are used below once the totals column exists.
            PrintQuartiles(firstorderedData, qx1, qy1)

            firstorderedData = GetNextBlankCell(False)
            Dim sy1 As IRange = Nothing
            Dim sx1 As IRange = Nothing
            ' sy1 receives the two value cells of the first row and sx1 the pair 0 and Scaling of
            ' the second row; BuildXAxisScale later plots sx1 as x values and sy1 as y values.
            PrintXAxesScalePoints(firstorderedData, scaleValueRange, sy1, sx1)

            Dim xSeriesName As IRange = Nothing
            Dim yLabelsSeriesName As IRange = Nothing
            Dim yErrorBarsSeriesName As IRange = Nothing
            Dim ySeriesName As IRange = Nothing
            Dim yHighlightSeriesName As IRange = Nothing
            ' DirectCast requires both name collections to be List(Of Object) at run time; any
            ' other type throws InvalidCastException here. The X Axis Series label goes beside
            ' firstorderedData, the others to the fixed cells named by the constants.
            PrintInsightSeriesNames(DirectCast(dataChart.SeriesNames, List(Of Object)), DirectCast(dataChart.HighlightSeriesNames, List(Of Object)), firstorderedData, xSeriesName, _
                yLabelsSeriesName, yErrorBarsSeriesName, ySeriesName, yHighlightSeriesName)

            ' From here blocks are placed side by side: GetNextBlankCell(True) moves right past
            ' the used columns and always starts three rows below the first used row, so every
            ' column block begins on the same row.
            firstorderedData = GetNextBlankCell(True)

            Dim uniqueIdSave As IRange = Nothing
            Dim visibleSave As IRange = Nothing
            Dim scaledQuantitySum As IRange = Nothing
            Dim quantitySave As IRange = Nothing
            Dim originalDataRanges As List(Of IRange) = Nothing
            Dim itemAddress As IRange = Nothing
            ' The ByRef outputs arrive under other names: uniqueIdSave gets the copied item
            ' column, scaledQuantitySum the cell summing all raw quantities, quantitySave the 1 to
            ' total sequence column, visibleSave the Visible column and itemAddress the per-row
            ' Total column.
            PrintOriginalData(firstorderedData, total, itemList, quantityList, priceList, mainItemRangeName, mainQuantityRangeName, _
                pricesRangeNameList, scaleValueRange, uniqueIdSave, originalDataRanges, scaledQuantitySum, quantitySave, visibleSave, itemAddress)

            ' The Y Axis Max is the largest per-row total raised by the % Above cell: a largest
            ' total of 80 with 40% gives 112.
            qy1.Formula = $"=MAX({itemAddress.Address(True, True)})*(1+{qx1.Address(True, True)})"

            Dim sequenceCount As Integer
            ' The four Point cells of the Y Axis row are set to 1; CreateErrorBars plots them on a
            ' secondary axis fixed at 0 to 1, which puts every quartile caption at the top of the
            ' plot area.
            For sequenceCount = 1 To 4
                qy1.Offset(0, sequenceCount).Formula = "=1"
            Next

            Dim sequenceY2Range As IRange = Application.Range(qy1.Offset(0, 1), qy1.Offset(0, 4))

            ' x1 copies Scaling into the X Axis row; the next four cells are its quarter points,
            ' 2500, 5000, 7500 and 10000 when Scaling is 10000.
            Dim x1 As IRange = qy1.Offset(1, 0)
            x1.Formula = "=" & scaleValueRange.Address(True, True)

            Dim x11 As IRange = x1.Offset(0, 1)
            x11.Formula = $"={x1.Address(True, True)}*0.25"

            Dim x2 As IRange = x1.Offset(0, 2)
            x2.Formula = $"={x1.Address(True, True)}*0.50"

            Dim x3 As IRange = x1.Offset(0, 3)
            x3.Formula = $"={x1.Address(True, True)}*0.75"

            Dim x4 As IRange = x1.Offset(0, 4)
            x4.Formula = $"={x1.Address(True, True)}"

            Dim sequenceX1Range As IRange = Application.Range(x11, x4)

            ' The Heading X Axis row holds the midpoint of each quarter, 1250, 3750, 6250 and 8750
            ' for a Scaling of 10000; the quartile captions are plotted at these x values so each
            ' sits in the middle of its quarter.
            Dim x5 As IRange = x1.Offset(1, 1)
            x5.Offset(0, 0).Formula = $"={x11.Address(True, True)}/2"
            x5.Offset(0, 1).Formula = $"={x11.Address(True, True)}+(({x2.Address(True, True)}-{x11.Address(True, True)})/2)"
            x5.Offset(0, 2).Formula = $"={x2.Address(True, True)}+(({x3.Address(True, True)}-{x2.Address(True, True)})/2)"
            x5.Offset(0, 3).Formula = $"={x3.Address(True, True)}+(({x4.Address(True, True)}-{x3.Address(True, True)})/2)"

            Dim x6 As IRange = Application.Range(x5, x5.Offset(0, 3))

            firstorderedData = GetNextBlankCell(True)

            Dim virsibleSeqResultsTotalSum As IRange = Nothing
            Dim virsibleSeqTotalsSave As IRange = Nothing
            Dim scaledOrdered As IRange = Nothing
            Dim orderdItemRange As IRange = Nothing
            ' Inputs are, in order, the sequence, Visible and Total columns, the sort code and the
            ' item column from PrintOriginalData. The outputs again arrive under other names:
            ' virsibleSeqResultsTotalSum is the ordered item column, virsibleSeqTotalsSave the
            ' ordered scaled quantities, scaledOrdered the whole ordered table and orderdItemRange
            ' the ordered totals column.
            PrintSequencedData(firstorderedData, quantitySave, visibleSave, itemAddress, sequenceCodeValueRange, uniqueIdSave, scaleValueRange, _
               virsibleSeqResultsTotalSum, virsibleSeqTotalsSave, scaledOrdered, orderdItemRange)

            firstorderedData = GetNextBlankCell(True)
            Dim highlightSeriesHeadingRange As IRange = firstorderedData.Offset(-2, 0)
            highlightSeriesHeadingRange.Formula = "Highlight Items"

            ' One entry per series slot: a slot holds the saved highlight name when that highlight
            ' exists and stays an empty list otherwise, which makes CreateHightlightRange leave
            ' its column blank.
            Dim listOfHighlights As New List(Of List(Of Object))
            For highlightQuantityCount = 0 To MaximumSeries - 1
                Dim highlightList As New List(Of Object)
                If highlightQuantityCount < dataChart.HighlightRanges.Count Then
                    highlightList.Add(highlightSeriesNames(highlightQuantityCount))
                Else
                    highlightList = New List(Of Object)
                End If
                listOfHighlights.Add(highlightList)
            Next

            ' Column 0 numbers the rows 1 to total; each slot column to its right lists the items
            ' of one highlight range by indexing its saved name with those numbers.
            Dim sequenceRange As IRange = CreateSeqence(firstorderedData.Offset(0, 0), total)
            Dim sequenceReturned As New List(Of IRange)
            For highlightQuantityCount = 0 To MaximumSeries - 1
                Dim Description As IRange = firstorderedData.Offset(-1, highlightQuantityCount + 1)
                Description.Formula = (highlightQuantityCount + 1).ToString

                sequenceReturned.Add(CreateHightlightRange(firstorderedData.Offset(0, highlightQuantityCount + 1), total, listOfHighlights.Item(highlightQuantityCount), _
                                                  sequenceRange, highlightQuantityCount))
            Next

            ' Range over two cells covers the whole rectangle between them, so this spans every
            ' slot column over all rows, which is what the COUNTIF in CreateChartShowData
            ' searches.
            Dim highlightBlockRange As IRange = Application.Range(sequenceReturned(0), sequenceReturned(sequenceReturned.Count - 1))

            firstorderedData = GetNextBlankCell(True)
            Dim mainSeriesHeadingRange As IRange = firstorderedData.Offset(-2, 0)
            mainSeriesHeadingRange.Formula = "DISPLAY THE MAIN SERIES"

            ' Each item gets two rows with the same rank (1, 1, 2, 2, ...), so in the stacked area
            ' each item draws a flat top: both rows share its height and their x values are the
            ' start and the end of its band.
            Dim displayRange As IRange = CreateChartStaggeredOrder(firstorderedData, total)

            ' Item names in display order, taken from column 2 of the ordered table; the highlight
            ' blocks below test against this same column.
            Dim displayItems As IRange = CreateOrderedData(firstorderedData.Offset(0, 1), 100, scaledOrdered, displayRange, 2, "Item")

            ' TRUE for rows whose item is in none of the highlight lists, so the main series carry
            ' prices only for items no highlight has taken.
            Dim displayData As IRange = CreateChartShowData(firstorderedData.Offset(0, 2), 100, displayItems, highlightBlockRange, False)

            ' x values: 0 first, then each running sum of scaled quantities twice. Scaled
            ' quantities 2500 and 7500 give 0, 2500, 2500, 10000, 10000, a 2500-wide band followed
            ' by a 7500-wide one.
            Dim displayQuantitySeries As IRange = CreateChartQuantity(firstorderedData.Offset(0, 3), 100, scaledOrdered, displayRange)

            Dim displayPriceSeriesList As New List(Of IRange)
            For highlightQuantityCount = 0 To MaximumSeries - 1
                ' One display column per series slot; slot i reads column 6 + i of the ordered
                ' table, so slots without a price range show the zeros of their empty columns.
                Dim displayIRange As IRange = CreateChartSeriesDataRange(firstorderedData.Offset(0, 4 + highlightQuantityCount), 100, displayRange, displayData, scaledOrdered, 6 + highlightQuantityCount, "Series " & (highlightQuantityCount + 1).ToString)
                displayPriceSeriesList.Add(displayIRange)
            Next
            ' After the loop the counter equals MaximumSeries, so this total column lands one
            ' blank column after the last series column; each row sums the first through the last
            ' series cell of that row.
            Dim priceTotalRange As IRange = CreateTotal(firstorderedData.Offset(0, 5 + highlightQuantityCount), 100, displayPriceSeriesList.First.Cells.Item(1, -1).Address(True, True), displayPriceSeriesList.Last.Cells.Item(1, -1).Address(True, True))

            'thsi holds the highligh replated stuff
            Dim highlightPriceSeriesLists As New List(Of List(Of IRange))
            Dim highlightQuantitySeriesList As New List(Of IRange)

            ' Each highlight gets a block that repeats the main layout with the show test
            ' inverted, so its series carry prices only for the items in that highlight's column
            ' and zero elsewhere.
            For highlightIndex = 0 To dataChart.HighlightRanges.Count - 1
                firstorderedData = GetNextBlankCell(True)
                Dim heading As IRange = firstorderedData.Offset(-2, 0)
                heading.Formula = "HIGHLIGHTED SERIES"

                Dim orderedHighlightSeqRange As IRange = CreateChartStaggeredOrder(firstorderedData, total)
                ' The returned column is not kept; the show test below uses the main block's
                ' displayItems, which follows the same staggered order.
                CreateOrderedData(firstorderedData.Offset(0, 1), 100, scaledOrdered, displayRange, 2, "Item")
                ' Column highlightIndex + 1 of the highlight block is highlight highlightIndex, because the
                ' block starts at the first slot column.
                Dim highlightRangeColumn As IRange = Application.Range(highlightBlockRange.Columns(highlightIndex + 1).Cells(1, -1), highlightBlockRange.Columns(highlightIndex + 1).Cells(highlightBlockRange.Columns(highlightIndex + 1).Cells.Count, -1))

                ' With opposite True an item listed in this highlight is TRUE here and FALSE in
                ' the main block, so its band moves from the main series to this highlight's
                ' series.
                Dim highlightshowData As IRange = CreateChartShowData(firstorderedData.Offset(0, 2), 100, displayItems, highlightRangeColumn, True)

                Dim displayhighlightQuantitySeries As IRange = CreateChartQuantity(firstorderedData.Offset(0, 3), 100, scaledOrdered, displayRange)

                Dim displayhighlightPriceSeriesList As New List(Of IRange)
                For highlightQuantityCount = 0 To MaximumSeries - 1
                    ' Values use this block's own staggered column, which holds the same ranks 1,
                    ' 1, 2, 2 as displayRange.
                    Dim displayIRangehihglight As IRange = CreateChartSeriesDataRange(firstorderedData.Offset(0, 4 + highlightQuantityCount), 100, orderedHighlightSeqRange, highlightshowData, scaledOrdered, 6 + highlightQuantityCount, "Series " & (highlightQuantityCount + 1).ToString)
                    displayhighlightPriceSeriesList.Add(displayIRangehihglight)
                Next
                Dim hightlightPriceTotalRange As IRange = CreateTotal(firstorderedData.Offset(0, 5 + highlightQuantityCount), 100, displayhighlightPriceSeriesList.First.Cells.Item(1, -1).Address(True, True), displayhighlightPriceSeriesList.Last.Cells.Item(1, -1).Address(True, True))
                highlightPriceSeriesLists.Add(displayhighlightPriceSeriesList)
                highlightQuantitySeriesList.Add(displayhighlightQuantitySeries)
            Next

            firstorderedData = GetNextBlankCell(True)
            Dim labelHeading As IRange = firstorderedData.Offset(-2, 0)
            labelHeading.Formula = "SCATTER LABELS"
            ' This block and the ordered data block both start on the row GetNextBlankCell(True)
            ' gives, which CreateLabelsItemRange relies on.
            Dim labelVisibleInsightSequenceFound As IRange = CreateSeqence(firstorderedData, total)

            ' The label columns are built in dependency order: items and ordered scaled quantities
            ' from PrintSequencedData, a running sum of those quantities, band midpoints from
            ' both, then the ordered totals as heights.
            Dim labelsItemRange As IRange = CreateLabelsItemRange(firstorderedData.Offset(0, 1), total, virsibleSeqResultsTotalSum)
            Dim labelsQuantityRange As IRange = CreateLabelsQuantityRange(firstorderedData.Offset(0, 2), total, virsibleSeqTotalsSave)
            Dim labelsCumulativeQuantityRange As IRange = CreateLabelsCumulativeQuantityRange(firstorderedData.Offset(0, 3), total, labelsQuantityRange)
            Dim labelsXAxisRange As IRange = CreateLabelsXAxisRange(firstorderedData.Offset(0, 4), total, labelsCumulativeQuantityRange, virsibleSeqTotalsSave)
            ' Heights are the ordered stacked totals, so each label sits at the top of its item's
            ' band.
            Dim labelsYAxisRange As IRange = CreateLabelsYAxisRange(firstorderedData.Offset(0, 5), total, orderdItemRange)
            Dim labelsYAxisPositiveRange As IRange = CreateLabelsYAxisPositiveNegativeRange(firstorderedData.Offset(0, 6), total, labelsYAxisRange, True, "Y Axis Positive")
            Dim labelsYAxisNegativeRange As IRange = CreateLabelsYAxisPositiveNegativeRange(firstorderedData.Offset(0, 7), total, labelsYAxisRange, False, "Y Axis Negative")

            ' Toggling leaves the legend switched on before the series below are added, so the
            ' first ManageLegend call finds it on.
            chart.HasLegend = False
            chart.HasLegend = True

            ' Main series go in first, one per price range in order, with the main block's
            ' quantity column as x values and a name linked to the matching cell of the
            ' series-name list.
            For priceIndex = 0 To dataChart.PriceRanges.Count - 1
                BuildSeries(chart, displayPriceSeriesList(priceIndex), displayQuantitySeries, dataChart.SeriesColours(priceIndex), _
                            DirectCast(dataChart.SeriesNames, List(Of Object)).Item(priceIndex), ySeriesName.Cells.Item(priceIndex + 1, -1))
            Next

            ' Then, per highlight, one series per price range, all in that highlight's colour and
            ' named from that highlight's cell, with the highlight block's quantity column as x
            ' values.
            For highlightIndex = 0 To highlightPriceSeriesLists.Count - 1
                For priceIndex = 0 To dataChart.PriceRanges.Count - 1
                    BuildSeries(chart, highlightPriceSeriesLists.Item(highlightIndex).Item(priceIndex), highlightQuantitySeriesList(highlightIndex), dataChart.HighlightColours(highlightIndex), _
                            DirectCast(dataChart.HighlightSeriesNames, List(Of Object)).Item(highlightIndex), yHighlightSeriesName.Cells.Item(highlightIndex + 1, -1))
                Next
            Next
            If dataChart.ShowLabels Then
                BuildSeriesLabels(chart, labelsItemRange, labelsXAxisRange, labelsYAxisRange, yLabelsSeriesName)
            End If

            SetChartTitle(chart, dataChart.ChartTitle, currentSheet)
            ' A time-scale category axis positions points by their numeric x value rather than by
            ' their order, so repeated x values form vertical steps and band widths follow the
            ' scaled quantities.
            SetCategoryAxis(chart, XlCategoryType.xlTimeScale, XlTimeUnit.xlDays, 1000, dataChart.HasQuartiles, editMode)
            ' Drop lines use the same colour index as the plot-area fill and the series borders.
            chart.ChartGroups.Item(0).HasDropLines = True
            chart.ChartGroups.Item(0).DropLines.Border.ColorIndex = 2
            With chart
                .Parent.Placement = XlPlacement.xlFreeFloating
                .PlotArea.Interior.ColorIndex = 2
                If dataChart.HasQuartiles = True Then
                    .PlotArea.Border.ColorIndex = LineColourIndex
                Else
                    .PlotArea.Border.ColorIndex = 2
                End If
            End With

            If dataChart.HasQuartiles Then
                CreateErrorBars(chart, sequenceX1Range, sequenceY2Range, x6, editMode, yErrorBarsSeriesName)
            End If

            ' ActiveSheet is still the sheet the layout was written to, so this sets the
            ' visibility of the chart worksheet, not of the user's sheet.
            Dim sheet As IWorksheet = Application.ActiveSheet
            If ExcelSheetManager.ShowInsightSheets Then
                sheet.Visible = XlSheetVisibility.xlSheetVisible
            Else
                sheet.Visible = XlSheetVisibility.xlSheetVeryHidden
            End If

            chart.Parent.Select()

            BuildXAxisScale(chart, sx1, sy1, scaledQuantitySum, dataChart.HasQuartiles, xSeriesName)
            ' Tags the chart with its data worksheet's name in a hidden label, added only once per
            ' chart.
            SetChartIdHiddenLabel(chart, chartWorksheetName)

        Catch ex As Exception
            ' Only the message is passed on: callers receive a plain Exception without the
            ' original type or stack trace.
            Throw New Exception(ex.Message)
        Finally
            manager.RestoreFromManual()
        End Try

    End Sub

    ''' <summary>
    ''' Writes a Highlight Series Names heading and then one row per entry, Series n on the left and
    ''' the name one column right; a range entry becomes a formula linking to it, anything else is
    ''' written as its text. The returned union of value cells lets row n of the result name
    ''' highlight n, and an empty list returns Nothing.
    ''' </summary>
    Private Shared Function PrintHighlightSeriesNames(seriesNames As List(Of Object), ByVal startRange As IRange) As IRange

        Dim returnRange As IRange = Nothing
        Dim count As Integer = 1

        startRange.Formula = "Highlight Series Names"
        startRange = startRange.Offset(1, 0)
        For Each obj As Object In seriesNames
            startRange.Formula = "Series " & CType(count, String)

            If TypeOf obj Is IRange Then
                ' The external address carries workbook and sheet, so the link resolves from the
                ' chart worksheet.
                startRange.Offset(0, 1).Formula = "=" & DirectCast(obj, IRange).Address(True, True, XlReferenceStyle.xlA1, True)
            Else
                startRange.Offset(0, 1).Formula = obj.ToString

            End If
            If returnRange IsNot Nothing Then
                returnRange = Application.Union(returnRange, startRange.Offset(0, 1))
            Else
                returnRange = startRange.Offset(0, 1)
            End If
            startRange = startRange.Offset(1, 0)
            count += 1
        Next

        Return returnRange

    End Function

    ''' <summary>
    ''' Same layout as PrintHighlightSeriesNames under a Series Names heading. BuildSeries links
    ''' each main series name to row n of the returned range, and DeleteInsightSeries reads these
    ''' value cells back on the next build, starting one row below and one column right of
    ''' SeriesNames.
    ''' </summary>
    Private Shared Function PrintSeriesNames(seriesNames As List(Of Object), ByVal startRange As IRange) As IRange

        Dim returnRange As IRange = Nothing
        Dim count As Integer = 1

        startRange.Formula = "Series Names"
        startRange = startRange.Offset(1, 0)
        For Each obj As Object In seriesNames
            startRange.Formula = "Series " & CType(count, String)

            If TypeOf obj Is IRange Then
                startRange.Offset(0, 1).Formula = "=" & DirectCast(obj, IRange).Address(True, True, XlReferenceStyle.xlA1, True)
            Else
                startRange.Offset(0, 1).Formula = obj.ToString

            End If
            If returnRange IsNot Nothing Then
                returnRange = Application.Union(returnRange, startRange.Offset(0, 1))
            Else
                returnRange = startRange.Offset(0, 1)
            End If
            startRange = startRange.Offset(1, 0)
            count += 1
        Next

        Return returnRange

    End Function

    Private Shared Sub PrintXAxesScalePoints(ByVal startRange As IRange, ByVal scaleFactorRange As IRange, _
                                        ByRef xAxisPointsY As IRange, ByRef xAxisPointsX As IRange)
        startRange.Formula = "X Axis Scale Points"
        startRange.Offset(0, 1).Formula = "0"
        startRange.Offset(0, 2).Formula = "0"
        xAxisPointsY = startRange.Application.Range(startRange.Offset(0, 1), startRange.Offset(0, 2))
        startRange.Offset(1, 1).Formula = "0"
        ' The right end follows the Scaling cell, so the scale series always ends at the full axis
        ' width.
        startRange.Offset(1, 2).Formula = "=" & scaleFactorRange.Address(True, True)
        xAxisPointsX = startRange.Application.Range(startRange.Offset(1, 1), startRange.Offset(1, 2))

    End Sub

    ''' <summary>
    ''' Lays out the quartile grid: row labels in the first column, the editable % Above margin, and
    ''' the Max and Point 1 to 4 columns that BuildCurveChart fills for the Y Axis, X Axis and
    ''' Heading X Axis rows. The ByRef outputs hand back the two cells the caller writes formulas
    ''' into.
    ''' </summary>
    Private Shared Sub PrintQuartiles(ByVal startRange As IRange, _
                                        ByRef percentAbove As IRange, ByRef errorBarsMax As IRange)

        startRange.Formula = "Quartiles"

        startRange.Offset(1, 0).Formula = "% Above"
        ' Entered as text with a percent sign, which Excel stores as the number 0.4 shown as a
        ' percentage.
        startRange.Offset(1, 1).Formula = "40%"
        percentAbove = startRange.Offset(1, 1)

        startRange.Offset(3, 0).Formula = "Error Bars"

        startRange.Offset(3, 1).Formula = "Max"

        Dim errorCorrectionCount As Integer = 0
        Do While errorCorrectionCount <= 3
            startRange.Offset(3, (2 + errorCorrectionCount)).Formula = ("Point " & (errorCorrectionCount + 1)).ToString
            errorCorrectionCount = errorCorrectionCount + 1
        Loop

        startRange.Offset(4, 0).Formula = "Y Axis"
        errorBarsMax = startRange.Offset(4, 1)

        startRange.Offset(5, 0).Formula = "X Axis"

        startRange.Offset(6, 0).Formula = "Heading X Axis"

    End Sub

    ''' <summary>
    ''' Copies the user's data into a table of total rows starting at the sequence column. Its
    ''' column positions are fixed because later INDEX calls use them as 1-based column numbers:
    ''' items 2, visible 3, quantities 4, scaled quantities 5, series i at 6 + i, and the row total
    ''' at 7 + MaximumSeries.
    ''' </summary>
    Private Shared Sub PrintOriginalData(ByVal startRange As IRange, ByVal total As Integer, ByVal mines As List(Of String), ByVal quantity As List(Of String), _
                                    ByVal prices As List(Of List(Of String)), ByVal chartItemRangeName As String, _
                                    ByVal chartQuantityRangeName As String, ByVal chartPricesRangeNameList As List(Of String), _
                                    scaleFactor As IRange, _
                                    ByRef itemRange As IRange, ByRef originalDataRanges As List(Of IRange), _
                                    ByRef quantitySum As IRange, _
                                    ByRef sequenceRange As IRange, ByRef visibleRange As IRange, _
                                    ByRef totalRange As IRange)

        startRange.Offset(-2, 0).Formula = "ORIGINAL DATA"
        startRange.Offset(-1, 0).Formula = "Sequence"

        sequenceRange = CreateSeqence(startRange, total)
        startRange.Offset(-1, 1).Formula = "Items"
        itemRange = CopySourceData(startRange.Offset(0, 1), mines, chartItemRangeName)
        Dim itemAddressList As List(Of String) = GetRangeAddressList(itemRange)
        startRange.Offset(-1, 2).Formula = "Visible"
        visibleRange = CreateVisible(startRange.Offset(0, 2), total, chartItemRangeName, sequenceRange)
        Dim visibleAddressList As List(Of String) = GetRangeAddressList(visibleRange)
        startRange.Offset(-1, 3).Formula = "Quantities"
        Dim quantityRange As IRange = CopySourceData(startRange.Offset(0, 3), quantity, chartQuantityRangeName)
        ' Sits directly below the last of the total rows and sums every copied quantity, visible
        ' or not; the right-hand x-axis label links to this cell, while band widths use the
        ' visible-only sum built in PrintSequencedData.
        quantitySum = quantityRange.Cells.Item(total, -1).Offset(1, 0)
        quantitySum.Formula = $"=SUM({quantityRange.Address(True, True)})"

        Dim quantityAddressList As List(Of String) = GetRangeAddressList(quantityRange)

        startRange.Offset(-1, 4).Formula = "Scaled Quantities"
        ' A scaled quantity is the quantity divided by the sum, times Scaling: quantities 1, 1 and
        ' 2 with Scaling 10000 give 2500, 2500 and 5000.
        CreateScaledQty(startRange.Offset(0, 4), total, quantityRange, quantitySum, scaleFactor)

        Dim priceSeriesCount As Integer = 0

        Dim priceAddressListList As New List(Of List(Of String))

        originalDataRanges = New List(Of IRange)
        For priceSeriesCount = 0 To MaximumSeries - 1
            startRange.Offset(-1, 5 + priceSeriesCount).Formula = "Series " & CType(priceSeriesCount + 1, String)
            Dim priceIRange As IRange = startRange.Offset(0, 5 + priceSeriesCount)
            ' Slots with a price range copy it; the rest get an empty range of the same 50 rows,
            ' so the address lists and the total formula still cover all MaximumSeries columns.
            If prices.Count > priceSeriesCount Then
                priceAddressListList.Add(GetRangeAddressList(CopySourceData(priceIRange, prices.Item(priceSeriesCount), chartPricesRangeNameList.Item(priceSeriesCount))))

                Dim priceIBottomRange As IRange = startRange.Offset(49, 5 + priceSeriesCount)
                Dim origiansDataRange As IRange = Application.Range(priceIRange, priceIBottomRange)
                originalDataRanges.Add(origiansDataRange)

            Else
                Dim priceIBottomRange As IRange = startRange.Offset(0, 5 + priceSeriesCount)
                Dim priceIBottom2Range As IRange = startRange.Offset(49, 5 + priceSeriesCount)
                Dim origiansDataRange As IRange = Application.Range(priceIBottomRange, priceIBottom2Range)
                priceAddressListList.Add(GetRangeAddressList(origiansDataRange))
                originalDataRanges.Add(origiansDataRange)
            End If
        Next

        ' priceSeriesCount equals MaximumSeries after the loop, so the total column sits one blank
        ' column right of the last series and sums, row by row, from the first to the last series
        ' column.
        totalRange = CreateTotal(startRange.Offset(0, 6 + priceSeriesCount), total, priceAddressListList.First.First, priceAddressListList.Last.First)

    End Sub

    ''' <summary>
    ''' Builds the sequence control block, which drops hidden items and gives each visible item a
    ''' unique display position, then the ordered data block, which lists items in that order with
    ''' the same column layout as the original table. Control columns are written out of
    ''' left-to-right order because Selected Seq. in column 0 needs the ranks from columns 5 to 7
    ''' first.
    ''' </summary>
    Private Shared Sub PrintSequencedData(ByVal startRange As IRange, ByVal sequenceRange As IRange, ByVal visibleRange As IRange, ByVal totalRange As IRange, _
                ByVal sequenceCode As IRange, ByVal itemRange As IRange, _
                scaleFactor As IRange, ByRef orderedItemRange As IRange, ByRef orderedScaledQuantityRange As IRange, _
                ByRef orderedTableRange As IRange, ByRef orderedTotalsRange As IRange)

        'Do the work to find the selected sequence items

        startRange.Offset(-2, 0).Formula = "SEQUENCE CONTROL"
        Dim visibleIndexRange As IRange = CreateVisibleIndex(startRange.Offset(0, 3), total, sequenceRange, visibleRange)
        Dim visibleTotalsRange As IRange = CreateVisibleTotals(startRange.Offset(0, 4), total, visibleIndexRange, totalRange)
        Dim rankAscendantRange As IRange = CreateRank(startRange.Offset(0, 5), total, visibleTotalsRange, visibleIndexRange, True, "Rank Asc")
        Dim rankDescendantRange As IRange = CreateRank(startRange.Offset(0, 6), total, visibleTotalsRange, visibleIndexRange, False, "Rank Desc")
        Dim originalRankRange As IRange = CreateOriginalRank(startRange.Offset(0, 7), total, visibleIndexRange)
        ' Written only after the ranks exist, since it chooses one of them by the sort code.
        Dim currentSequence As IRange = CreateSelectedSequence(startRange.Offset(0, 0), total, sequenceCode, rankAscendantRange, rankDescendantRange, originalRankRange)
        Dim resolveDuplicatesRange As IRange = CreateResolveDuplicates(startRange.Offset(0, 1), total, currentSequence)
        Dim finalSequenceRange As IRange = CreateFinalSequence(startRange.Offset(0, 2), total, currentSequence, resolveDuplicatesRange)

        'end work

        startRange = GetNextBlankCell(True)

        startRange.Offset(-2, 0).Formula = "ORDERED DATA"

        ' Lookup table from Final Seq. to Rank Asc; its second column is Visible Index, the
        ' original sequence number. Its last row is set by the item column's row count, which is
        ' total.
        Dim orderedTableToUseToCreateTable As IRange = Application.Range(finalSequenceRange.Cells.Item(1, -1).Address(True, True) & ":" & rankAscendantRange.Cells.Item(itemRange.RowCount, -1).Address(True, True))

        ' For display position k this finds the row whose final sequence is k and returns its
        ' original sequence number: with final sequences 2, 3, 1, position 1 returns 3. Positions
        ' beyond the number of visible items give #N/A.
        Dim sequenceItemRange As IRange = CreateSequenceItemRange(startRange.Offset(0, 0), total, sequenceRange, orderedTableToUseToCreateTable, "Item Seq.")

        ' Original table from the sequence column to the Total column; CreateTotal returns total +
        ' 1 cells, so RowCount - 1 ends the table on the last data row.
        Dim rangeToUSE As IRange = Application.Range(sequenceRange.Cells.Item(1, -1), totalRange.Cells.Item(totalRange.RowCount - 1, -1))

        ' Each ordered column is an INDEX into that table at the looked-up row; rows that came
        ' back #N/A become 0, so positions past the visible items hold zeros.
        orderedItemRange = CreateOrderedData(startRange.Offset(0, 1), total, rangeToUSE, sequenceItemRange, 2, "Item")
        Dim orderedVisibleRange As IRange = CreateOrderedData(startRange.Offset(0, 2), total, rangeToUSE, sequenceItemRange, 3, "Item Visible")
        Dim orderedQuantitysRange As IRange = CreateOrderedData(startRange.Offset(0, 3), total, rangeToUSE, sequenceItemRange, 4, "Qty")
        Dim quantitySum As IRange = orderedQuantitysRange.Cells.Item(total, -1).Offset(1, 0)
        ' Sum of the ordered, and therefore visible, quantities; scaling against it makes the
        ' visible items fill the whole Scaling width, so with only quantities 1 and 3 visible they
        ' become 2500 and 7500 out of 10000.
        quantitySum.Formula = $"=SUMIF({orderedQuantitysRange.Address(True, True)}, ""<>#N/A"")"

        startRange.Offset(-1, 4).Formula = "Scaled Quantities"
        orderedScaledQuantityRange = CreateScaledQty(startRange.Offset(0, 4), total, orderedQuantitysRange, quantitySum, scaleFactor)
        'Total the Scale range
        orderedScaledQuantityRange.Cells(total, -1).Offset(1, 0).Formula = $"=SUMIF({orderedScaledQuantityRange.Address(True, True)}, ""<>#N/A"")"


        Dim orderedSeriesRanges As New List(Of IRange)
        Dim seriesIndex As Integer = 0
        For seriesIndex = 0 To MaximumSeries - 1
            orderedSeriesRanges.Add(CreateOrderedData(startRange.Offset(0, 5 + seriesIndex), total, rangeToUSE, sequenceItemRange, 6 + seriesIndex, "Series " & (seriesIndex + 1)))
        Next

        ' After the loop seriesIndex equals MaximumSeries, so this lands one blank column past the
        ' last series, matching column 7 + MaximumSeries of the source table.
        orderedTotalsRange = CreateOrderedData(startRange.Offset(0, 6 + seriesIndex), total, rangeToUSE, sequenceItemRange, 7 + seriesIndex, "Total")

        ' Ordered table from Item Seq. to the totals column over total rows; its column numbers
        ' match the original table's, so the display blocks read scaled quantities from column 5
        ' and series i from column 6 + i.
        orderedTableRange = Application.Range(sequenceItemRange.Cells.Item(1, -1), orderedTotalsRange.Cells.Item(totalRange.RowCount - 1, -1))

    End Sub

    ''' <summary>
    ''' Writes the texts that name the helper scatter series and the two name lists; after the
    ''' first, labels go to the fixed LabelsName and ErrorBarLabels cells on blankRange's worksheet.
    ''' These texts must stay equal to the strings DeleteInsightSeries and GetInsightSeriesNames
    ''' compare with, or helper series from the previous build are not removed.
    ''' </summary>
    Private Shared Sub PrintInsightSeriesNames(ByVal chartSeriesNames As List(Of Object), ByVal chartHighlightSeriesNames As List(Of Object), blankRange As IRange, ByRef xAxisRange As IRange, _
            ByRef labelsRange As IRange, ByRef errorBarsRange As IRange, ByRef seriesRange As IRange, ByRef highlightSeriesRange As IRange)

        blankRange.Offset(0, 1).Formula = "X Axis Series"
        xAxisRange = blankRange.Offset(0, 1)

        blankRange = blankRange.Worksheet.Range(LabelsName)

        blankRange.Offset(0, 1).Formula = "Insight Labels"
        labelsRange = blankRange.Offset(0, 1)

        blankRange = blankRange.Worksheet.Range(ErrorBarLabels)
        blankRange.Offset(0, 1).Formula = "Insight Error Bar Labels"
        errorBarsRange = blankRange.Offset(0, 1)

        blankRange = blankRange.Worksheet.Range(SeriesNames)
        seriesRange = PrintSeriesNames(chartSeriesNames, blankRange)
        blankRange = blankRange.Worksheet.Range(HightlightSeriesNames)
        highlightSeriesRange = PrintHighlightSeriesNames(chartHighlightSeriesNames, blankRange)

    End Sub

    ''' <summary>
    ''' Adds a name for sourceRange to worksheet.Names and returns that name qualified by the sheet,
    ''' quoting the sheet name and doubling any apostrophe, so a sheet called Cost's Data yields
    ''' 'Cost''s Data'! followed by the name. A positive index is appended to both the stored name
    ''' and the returned text using format; index 0 appends nothing.
    ''' </summary>
    Private Shared Function SaveRangeName(ByVal sourceRange As IRange, ByVal worksheet As IWorksheet, ByVal name As String, _
                         Optional ByVal index As Integer = 0, Optional ByVal format As String = "") As String

        Dim returnText As String = "'" & worksheet.Name.Replace("'", "''") & "'!" & name

        If index > 0 Then
            returnText = returnText & index.ToString(format)
            name = name & index.ToString(format)
        End If

        Dim names As INames = worksheet.Names
        names.Add(name, sourceRange, DataObject.ForceShowNames)

        Return returnText

    End Function

    ''' <summary>
    ''' New chart object on the active sheet, 700 by 400 points placed 20 points from the left and
    ''' top, typed as stacked area so the price series stack.
    ''' </summary>
    Private Shared Function CreateChart() As IChart

        'Create a new chart
        Dim chartObj As IChartObject = Application.ActiveSheet.ChartObjects.Add(20, 20, 700, 400)

        'initialise chart
        chartObj.Chart.ChartType = XlChartType.xlAreaStacked
        Return chartObj.Chart

    End Function

    ''' <summary>
    ''' Returns the chart CleanUpHelpers finds for this id, so a rebuild reuses the user's chart
    ''' object with its position and size; only when none is found is a new one created.
    ''' </summary>
    Private Shared Function GetChart(uniqueId As String) As IChart

        'if deleting series, return existing chart
        Dim chartObj As IChartObject = CleanUpHelpers.GetInsightChart(uniqueId)

        If chartObj Is Nothing Then
            Return CreateChart()
        Else
            Return chartObj.Chart
        End If

    End Function
    Private Shared Function GetChartWorksheet(uniqueId As String, workbook As IWorkbook) As IWorksheet
        Dim worksheets As IWorksheets = workbook.Worksheets
        ' The sheet name must be xdif, digits, _Chart, and its digits must equal the chart id. A
        ' sheet inserted for an id that is not all digits is not found by this lookup.
        Dim regEx As Regex = New Regex("(xdif)(\d+)(_Chart)")
        ' The pattern is not anchored, so it also matches inside a longer sheet name;
        ' FirstOrDefault yields Nothing when no sheet matches.
        Return (From item In worksheets Where
            regEx.IsMatch(item.Name)
            Where regEx.Match(item.Name).Groups(2).Value = uniqueId).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns the chart worksheet's name, inserting the sheet when none exists. An existing sheet
    ''' is made visible before being activated, since the layout helpers write to
    ''' Application.ActiveSheet, and BuildCurveChart sets the final visibility at the end.
    ''' </summary>
    Private Shared Function GetChartWorksheetName(uniqueId As String, workbook As IWorkbook) As String

        Dim result As IWorksheet = GetChartWorksheet(uniqueId, workbook)

        If result Is Nothing Then
            Return ExcelSheetManager.InsertSheet("xdif" & uniqueId & "_Chart")
        Else
            Dim name As String = result.Name
            result.Visible = XlSheetVisibility.xlSheetVisible
            result.Activate()
            Return name
        End If

    End Function

    ''' <summary>
    ''' Finds where the next block goes from the active sheet's used range. Row mode leaves one
    ''' blank row under the used area and moves one column right of its first column, so used range
    ''' A1:C5 gives B7. Column mode leaves two blank columns after the last used column and starts
    ''' three rows below the first used row, room for a title and a header, so B1:D10 gives G4.
    ''' </summary>
    Private Shared Function GetNextBlankCell(Optional ByVal Column As Boolean = False) As IRange
        Dim usedRange As IRange = Application.ActiveSheet.UsedRange
        Dim nextCell As IRange
        If Column Then
            nextCell = usedRange.Cells.Item(1, -1).Offset(3, usedRange.ColumnCount + 2)
        Else
            nextCell = usedRange.Cells.Item(1, -1).Offset(usedRange.RowCount + 1, 1)
        End If
        Return nextCell
    End Function

    ''' <summary>
    ''' Writes the numbers 1 to total as values; the returned range ends at blank.Offset(total), one
    ''' row past the last number.
    ''' </summary>
    Private Shared Function CreateSeqence(ByVal blank As IRange, ByVal total As Integer) As IRange
        Dim countIndex As Integer = 0
        Do Until countIndex >= total
            blank.Offset(countIndex, 0).Value(XlRangeValueDataType.xlRangeValueDefault) = countIndex + 1
            countIndex = countIndex + 1
        Loop

        Return blank.Application.Range(blank, blank.Offset(countIndex, 0))
    End Function

    ''' <summary>
    ''' Each of total rows sums that row's cells from firstCell's column to lastCell's column, with
    ''' a Total heading above. Evaluate turns the address strings back into ranges, so they must be
    ''' absolute addresses it can resolve. The returned range is total + 1 cells long.
    ''' </summary>
    Private Shared Function CreateTotal(ByVal blank As IRange, ByVal total As Integer, firstCell As String, lastCell As String) As IRange

        blank.Offset(-1, 0).Formula = "Total"
        Dim firstCellIRange As IRange = Application.Evaluate(firstCell)
        Dim lastCellIRange As IRange = Application.Evaluate(lastCell)
        Dim errorCorrectionCount As Integer = 0
        Do Until errorCorrectionCount >= total

            blank.Offset(errorCorrectionCount, 0).Formula = $"=SUM({firstCellIRange.Offset(errorCorrectionCount, 0).Address(True, True)}:{lastCellIRange.Offset(errorCorrectionCount, 0).Address(True, True)})"

            errorCorrectionCount = errorCorrectionCount + 1
        Loop

        Return Application.Range(blank, blank.Offset(errorCorrectionCount, 0))
    End Function

    ''' <summary>
    ''' Each row ranks its total within totalRange when the row's visible index holds a number and
    ''' gives FALSE otherwise; RANK skips the FALSE entries, so hidden items take no rank. Order 1
    ''' gives rank 1 to the smallest total, order 0 to the largest.
    ''' </summary>
    Private Shared Function CreateRank(ByVal blank As IRange, ByVal total As Integer, ByVal totalRange As IRange, ByVal visibleIndexRange As IRange, _
            ByVal asc As Boolean, ByVal title As String) As IRange

        blank.Offset(-1, 0).Formula = title
        Dim rankCount As Integer = 0
        Dim formula As String = ""
        Do Until rankCount >= total
            If asc Then
                formula = "=IF({0}, RANK({1},{2},1))"
            Else
                formula = "=IF({0}, RANK({1},{2},0))"
            End If
            blank.Offset(rankCount, 0).Formula = String.Format(formula, visibleIndexRange.Cells.Item(rankCount + 1, -1).Address(True, True),
                    totalRange.Cells.Item(rankCount + 1, -1).Address(True, True), totalRange.Address(True, True))
            rankCount = rankCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(rankCount, 0))
    End Function

    ''' <summary>
    ''' Ranks the visible sequence numbers themselves in ascending order, giving each visible item
    ''' its position in sheet order: with rows 1 and 3 visible they get 1 and 2.
    ''' </summary>
    Private Shared Function CreateOriginalRank(ByVal blank As IRange, ByVal total As Integer, ByVal visibleIndexRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Original Rank"
        Dim rankCount As Integer = 0
        Do Until rankCount >= total
            blank.Offset(rankCount, 0).Formula = $"=IF({visibleIndexRange.Cells.Item(rankCount + 1, -1).Address(True, True)}, RANK({visibleIndexRange.Cells.Item(rankCount + 1, -1).Address(True, True)},{visibleIndexRange.Address(True, True)},1))"
            rankCount = rankCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(rankCount, 0))
    End Function

    ''' <summary>
    ''' Gives the row's sequence number when its Visible flag is non-zero and FALSE otherwise, which
    ''' removes hidden items from every rank computed from it.
    ''' </summary>
    Private Shared Function CreateVisibleIndex(ByVal blank As IRange, ByVal total As Integer, ByVal sequenceRange As IRange, ByVal visibleRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Visible Index"
        Dim rankCount As Integer = 0
        Do Until rankCount >= total
            blank.Offset(rankCount, 0).Formula = $"=IF({visibleRange.Cells.Item(rankCount + 1, -1).Address(True, True)},{sequenceRange.Cells.Item(rankCount + 1, -1).Address(True, True)})"
            rankCount = rankCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(rankCount, 0))
    End Function

    ''' <summary>
    ''' Copies the row's Total only for visible rows and FALSE otherwise, so the ranks compare
    ''' visible totals only.
    ''' </summary>
    Private Shared Function CreateVisibleTotals(ByVal blank As IRange, ByVal total As Integer, ByVal visibleIndexRange As IRange, ByVal totalRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Visible Totals"
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF({visibleIndexRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{totalRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)})"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' Adds the duplicate count to the selected rank so every visible item gets a distinct
    ''' position: 2, 2, 1 become 2, 3, 1. For a hidden item both cells are FALSE and the sum is 0, a
    ''' position the Item Seq. lookup never asks for. Returns exactly total cells.
    ''' </summary>
    Private Shared Function CreateFinalSequence(ByVal blank As IRange, ByVal total As Integer, ByVal selectedSequenceRange As IRange, ByVal resolveDuplicateRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Final Seq."

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"={selectedSequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}+{resolveDuplicateRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' RANK gives tied totals the same number; this counts how many rows from the top down to this
    ''' one hold the same value, minus one, so ranks 2, 2, 1 give 0, 1, 0.
    ''' </summary>
    Private Shared Function CreateResolveDuplicates(ByVal blank As IRange, ByVal total As Integer, ByVal selectedSequenceRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Resolve Dups"

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF({selectedSequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)},COUNTIF({selectedSequenceRange.Cells.Item(1, -1).Address(True, True)}:{selectedSequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}, ""="" & {selectedSequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)})-1)"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' For each row gives FALSE when the row's total is 0 and otherwise picks the ascending,
    ''' descending or original rank by comparing sequence with A and D. sequence is pasted into the
    ''' formula as written, so it must be a cell reference or quoted text.
    ''' </summary>
    Private Shared Function CreateSequenceCurrent(ByVal blank As IRange, ByVal total As Integer, ByVal sequenceNo As IRange, ByVal sequenceAsc As IRange, ByVal sequenceDesc As IRange, ByVal sequence As String, ByVal totalRange As IRange, ByVal title As String) As IRange

        blank.Offset(-1, 0).Formula = title
        Dim sequenceCount As Integer = 0
        For sequenceCount = 1 To total
            blank.Offset(sequenceCount - 1, 0).Formula = $"=IF({totalRange.Cells.Item(sequenceCount, -1).Address(True, True)}<>0, IF({sequence}=""A"", {sequenceAsc.Cells.Item(sequenceCount, -1).Address(True, True)}, IF({sequence}=""D"",{sequenceDesc.Cells.Item(sequenceCount, -1).Address(True, True)},{sequenceNo.Cells.Item(sequenceCount, -1).Address(True, True)})),FALSE)"
        Next
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    Private Shared Function CreateSequenceItemRange(ByVal blank As IRange, ByVal total As Integer, ByVal sequenceCurrentRange As IRange, ByVal physicalOrderTable As IRange, ByVal title As String) As IRange
        blank.Offset(-1, 0).Formula = title

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=VLOOKUP({sequenceCurrentRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{physicalOrderTable.Address(True, True)},2,False)"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))

    End Function

    ''' <summary>
    ''' For total rows writes a VLOOKUP into tableRange that yields 0 when the lookup ends in an
    ''' error; the returned range is total + 1 cells.
    ''' </summary>
    Private Shared Function CreateSequenceQuantityRange(ByVal blank As IRange, ByVal total As Integer, ByVal itemRange As IRange, ByVal tableRange As IRange) As IRange
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISERROR(VLOOKUP({itemRange.Cells.Item(sequenceCount + 1, -1)},{tableRange.Address(True, True)},{blank.Address(True, True)}),FALSE),0,VLOOKUP({itemRange.Cells.Item(sequenceCount + 1, -1)},{tableRange.Address(True, True)},{blank.Address(True, True)}))"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' SUBTOTAL function 3 counts the indexed source cell only when it is not empty and its row is
    ''' not hidden by a filter, giving 1 or 0; an index past the end of the named range is an error
    ''' and becomes 0.
    ''' </summary>
    Private Shared Function CreateVisible(ByVal blank As IRange, ByVal total As Integer, ByVal itemRange As String, ByVal sequenceRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Visible"

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISERROR(SUBTOTAL(3, INDEX({itemRange}, {sequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}))),0, SUBTOTAL(3, INDEX({itemRange}, {sequenceRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)})))"
            sequenceCount = sequenceCount + 1
        Loop

        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' A picks the ascending rank, D the descending one, any other code the original order; Excel's
    ''' text comparison ignores case, so a and d work too.
    ''' </summary>
    Private Shared Function CreateSelectedSequence(ByVal blank As IRange, ByVal total As Integer, ByVal sequenceCode As IRange, ByVal rankASC As IRange, ByVal rankDESC As IRange, ByVal rankORIG As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Selected Seq."

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF({sequenceCode.Address(True, True)}=""A"",{rankASC.Cells.Item(sequenceCount + 1, -1).Address(True, True)},IF({sequenceCode.Address(True, True)}=""D"",{rankDESC.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{rankORIG.Cells.Item(sequenceCount + 1, -1).Address(True, True)}))"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' For each row, INDEX into tableRange at the row number found in the same position of row and
    ''' at the fixed column; a #N/A row number makes INDEX return #N/A, which becomes 0. Returns
    ''' exactly total cells.
    ''' </summary>
    Private Shared Function CreateOrderedData(ByVal blank As IRange, ByVal total As Integer, ByVal tableRange As IRange, ByVal row As IRange, ByVal column As Integer, ByVal title As String) As IRange
        blank.Offset(-1, 0).Formula = title
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISNA(INDEX({tableRange.Address(True, True)},{row.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{column})),0,INDEX({tableRange.Address(True, True)},{row.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{column}))"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' range is the whole ordered item column; written into a single cell on the same row, Excel's
    ''' implicit intersection picks that row's item, which holds only while both blocks start on the
    ''' same row. Two non-breaking spaces (CHAR(160)) pad the label, and a zero quantity in the next
    ''' column gives an empty label.
    ''' </summary>
    Private Shared Function CreateLabelsItemRange(ByVal blank As IRange, ByVal total As Integer, ByVal range As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Item"
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF({blank.Offset(sequenceCount, 1).Address(True, True)}=0, """", {range.Address(True, True)} & CHAR(160) & CHAR(160))"
            sequenceCount += 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' Doubles total and writes each rank twice, so 50 items give 1, 1, 2, 2 up to 50, 50 in 100
    ''' rows; the returned range runs one cell further.
    ''' </summary>
    Private Shared Function CreateChartStaggeredOrder(ByVal blank As IRange, ByVal total As Integer) As IRange

        total = total * 2

        blank.Offset(-1, 0).Formula = "Rank"
        Dim rankCount As Integer = 0
        Dim staggeredRank As Integer = 1

        Do Until rankCount >= total
            blank.Offset(rankCount, 0).Formula = staggeredRank.ToString()
            blank.Offset(rankCount + 1, 0).Formula = staggeredRank.ToString()
            staggeredRank = staggeredRank + 1
            rankCount = rankCount + 2
        Loop

        Return blank.Application.Range(blank, blank.Offset(rankCount, 0))
    End Function

    ''' <summary>
    ''' Row 0 is 0; for each pair, the first row adds the scaled quantity (column 5) of the item
    ''' named by the staggered rank to the row above, and the second row repeats that formula.
    ''' Absolute references make the copy return the same running sum, so the pair marks the end of
    ''' one band and the start of the next.
    ''' </summary>
    Private Shared Function CreateChartQuantity(ByVal blank As IRange, ByVal total As Integer, ByVal orderedItemsTableRange As IRange, ByVal chartStaggeredOrderedRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Qty"
        Dim quantityCount As Integer = 0

        blank.Offset(0, 0).Formula = quantityCount.ToString

        For quantityCount = 1 To total - 1 Step 2
            blank.Offset(quantityCount, 0).Formula = $"={blank.Offset(quantityCount - 1, 0).Address(True, True)} + INDEX({orderedItemsTableRange.Address(True, True)},{chartStaggeredOrderedRange.Cells.Item(quantityCount + 1, -1).Address(True, True)},5)"
            blank.Offset(quantityCount + 1, 0).Formula = blank.Offset(quantityCount, 0).Formula
        Next

        Return blank.Application.Range(blank, blank.Offset(quantityCount, 0))
    End Function

    ''' <summary>
    ''' Works in pairs of rows: the first row of each pair takes the item's value from column
    ''' columnNum when its show flag is TRUE and 0 otherwise, and the second row repeats the same
    ''' formula, so both points of the band share one height. The show flag is read from the first
    ''' row of the pair only.
    ''' </summary>
    Private Shared Function CreateChartSeriesDataRange(ByVal blank As IRange, ByVal total As Integer, ByVal staggeredOrderRange As IRange, ByVal showDataRange As IRange, ByVal orderedTableRange As IRange, ByVal columnNum As Integer, ByVal title As String) As IRange
        blank.Offset(-1, 0).Formula = title
        Dim sequenceCount As Integer = 0

        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF({showDataRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)},INDEX({orderedTableRange.Address(True, True)},{staggeredOrderRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)},{columnNum}),0)"
            blank.Offset(sequenceCount + 1, 0).Formula = blank.Offset(sequenceCount, 0).Formula
            sequenceCount = sequenceCount + 2
        Loop

        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' Fills total rows only for a slot that has a name: each row indexes the highlight name by the
    ''' number in the same row of highlightRange and shows an empty string once the index passes its
    ''' end. A slot whose entry is Nothing gets empty formulas, and an empty slot is left untouched.
    ''' </summary>
    Private Shared Function CreateHightlightRange(ByVal blank As IRange, ByVal total As Integer, ByVal listOfHightlights As List(Of Object), ByVal highlightRange As IRange, ByVal index As Integer) As IRange

        'Pull in the highlight name range column and then decide what to do with it
        Dim i As Integer = 0
        For i = 0 To total - 1
            If listOfHightlights.Count > 0 Then
                Dim highlight As Object = listOfHightlights.Item(0)
                If Not highlight Is Nothing Then
                    blank.Offset(i, 0).Formula = $"=IF(ISERROR(INDEX({highlight.ToString},{highlightRange.Cells.Item(i + 1, -1).Address(True, True)})), """", INDEX({highlight.ToString},{highlightRange.Cells.Item(i + 1, -1).Address(True, True)}))"

                Else
                    blank.Offset(i, 0).Formula = ""
                End If
            End If
        Next
        Return blank.Application.Range(blank, blank.Offset(total - 1, 0))
    End Function

    ''' <summary>
    ''' Gives TRUE when the row's item appears nowhere in highlightItemsRange; with opposite True
    ''' the result is negated, so TRUE means the item is listed there.
    ''' </summary>
    Private Shared Function CreateChartShowData(ByVal blank As IRange, ByVal total As Integer, ByVal chartItemRange As IRange, ByVal highlightItemsRange As IRange, _
            Optional opposite As Boolean = False) As IRange
        blank.Offset(-1, 0).Formula = "Show Data"
        Dim sequenceCount As Integer = 0

        Do Until sequenceCount >= total
            If Not opposite Then
                blank.Offset(sequenceCount, 0).Formula = $"=IF(COUNTIF({highlightItemsRange.Address(True, True)},{chartItemRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}) = 0, TRUE, FALSE)"
            Else
                blank.Offset(sequenceCount, 0).Formula = $"=NOT(IF(COUNTIF({highlightItemsRange.Address(True, True)},{chartItemRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}) = 0, TRUE, FALSE))"
            End If
            sequenceCount = sequenceCount + 1
        Loop

        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' Each row divides its quantity by the sum cell and multiplies by Scaling, all with absolute
    ''' references; a zero sum gives #DIV/0! in every row. Returns exactly total cells.
    ''' </summary>
    Private Shared Function CreateScaledQty(ByVal blank As IRange, ByVal total As Integer, ByVal quantityRange As IRange, ByVal quantitySUM As IRange, ByVal scaleFactor As IRange) As IRange

        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"={quantityRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}/{quantitySUM.Address(True, True)}*{scaleFactor.Address(True, True)}"
            sequenceCount = sequenceCount + 1

        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' Copies the row's label height when it is non-negative (IsPositive True) or negative
    ''' (IsPositive False); a row failing the test gets FALSE.
    ''' </summary>
    Private Shared Function CreateLabelsYAxisPositiveNegativeRange(ByVal blank As IRange, ByVal total As Integer, yAxisRange As IRange, ByVal IsPositive As Boolean, ByVal title As String) As IRange
        blank.Offset(-1, 0).Formula = title
        Dim sequenceCount As Integer = 0
        Dim formula As String = ""
        Do Until sequenceCount >= total

            Dim currentYLabel As String = yAxisRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)

            If IsPositive Then
                formula = $"=IF({currentYLabel}>=0,{currentYLabel})"
            Else
                formula = $"=IF({currentYLabel}<0,{currentYLabel})"
            End If

            blank.Offset(sequenceCount, 0).Formula = formula

            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' Replaces #N/A in the ordered totals with 0, one row per item.
    ''' </summary>
    Private Shared Function CreateLabelsYAxisRange(ByVal blank As IRange, ByVal total As Integer, orderedTotalsRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Y Axis"
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISNA({orderedTotalsRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}), 0, {orderedTotalsRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)})"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' Running sum: the first row adds the first quantity to 0, and each later row adds its
    ''' quantity to the row above, so the last row reaches the full scaled width.
    ''' </summary>
    Private Shared Function CreateLabelsCumulativeQuantityRange(ByVal blank As IRange, ByVal total As Integer, ByVal LabelsQuantityRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Cum. Qty."
        Dim sequenceCount As Integer = 0
        blank.Offset(0, 0).Formula = $"=0+{LabelsQuantityRange.Cells.Item(1, -1).Address(True, True)}"
        For sequenceCount = 1 To total - 1
            blank.Offset(sequenceCount, 0).Formula = $"={blank.Offset(sequenceCount - 1, 0).Address(True, True)}+{LabelsQuantityRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}"
        Next
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' The first row copies the first ordered scaled quantity without a #N/A guard; later rows turn
    ''' #N/A into 0. The returned range has total + 1 cells.
    ''' </summary>
    Private Shared Function CreateLabelsQuantityRange(ByVal blank As IRange, ByVal total As Integer, ByVal orderedQuantityRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "Qty."
        Dim sequenceCount As Integer = 0
        blank.Offset(0, 0).Formula = $"=0+{orderedQuantityRange.Cells.Item(1, -1).Address(True, True)}"
        For sequenceCount = 1 To total - 1
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISNA({orderedQuantityRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}), 0, {orderedQuantityRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)})"
        Next
        Return blank.Application.Range(blank, blank.Offset(sequenceCount, 0))
    End Function

    ''' <summary>
    ''' Midpoint of each item's band: the running sum minus half the item's own width, so scaled
    ''' quantities 2500 and 7500 give 1250 and 6250; a #N/A width gives 0.
    ''' </summary>
    Private Shared Function CreateLabelsXAxisRange(ByVal blank As IRange, ByVal total As Integer, ByVal labelsQuantityRange As IRange, ByVal originalQuantityDataRange As IRange) As IRange
        blank.Offset(-1, 0).Formula = "X Axis"
        Dim sequenceCount As Integer = 0
        Do Until sequenceCount >= total
            blank.Offset(sequenceCount, 0).Formula = $"=IF(ISNA({originalQuantityDataRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}), 0, {labelsQuantityRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}-{originalQuantityDataRange.Cells.Item(sequenceCount + 1, -1).Address(True, True)}/2)"
            sequenceCount = sequenceCount + 1
        Loop
        Return blank.Application.Range(blank, blank.Offset(sequenceCount - 1, 0))
    End Function

    ''' <summary>
    ''' Adds the quartile caption series: a marker-less scatter on the secondary axis with x values
    ''' at the quarter midpoints in headingsRange, y values of 1, and one Quartile n caption above
    ''' each point. ManageLegend then tidies the legend as for a scatter, and the secondary value
    ''' axis is pinned to 0 to 1 without labels or ticks so the captions sit at the top and no
    ''' second scale shows.
    ''' </summary>
    Private Shared Sub CreateErrorBars(ByVal chart As IChart, ByVal XValuesRange As IRange, ByVal valuesRange As IRange, ByVal headingsRange As IRange, _
               ByVal editmode As Boolean, ByVal seriesName As IRange)

        Dim newSeries As ISeries = chart.SeriesCollection.NewSeries()

        newSeries.Name = GetCompatibleSeriesName(seriesName)
        newSeries.ChartType = XlChartType.xlXYScatter

        newSeries.MarkerStyle = XlMarkerStyle.xlMarkerStyleNone
        newSeries.AxisGroup = XlAxisGroup.xlSecondary

        newSeries.XValues = headingsRange
        newSeries.Values = valuesRange

        Dim errorCorrectionCount As Integer = 0
        Do While errorCorrectionCount <= (newSeries.Points.Count - 1)
            newSeries.Points.Item(errorCorrectionCount).ApplyDataLabels(XlDataLabelsType.xlDataLabelsShowLabel, False, False, False, True, False, False, False, False, Nothing)
            newSeries.DataLabels.Item(errorCorrectionCount).Caption = "Quartile " & (errorCorrectionCount + 1)
            newSeries.DataLabels.Item(errorCorrectionCount).Position = XlDataLabelPosition.xlLabelPositionAbove
            newSeries.DataLabels.Item(errorCorrectionCount).Font.ColorIndex = LineColourIndex
            newSeries.DataLabels.Item(errorCorrectionCount).Font.Size = labelFontSize
            newSeries.DataLabels.Item(errorCorrectionCount).Font.Name = font 'format the font
            errorCorrectionCount = errorCorrectionCount + 1
        Loop
        ManageLegend(chart, True, True)

        newSeries = Nothing

        'Remove the tick marks

        Dim axes As IAxis = chart.Axes(XlAxisType.xlValue, XlAxisGroup.xlSecondary)
        axes.MinimumScale = 0
        axes.MaximumScale = 1
        axes.TickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNone
        axes.MajorTickMark = XlTickMark.xlTickMarkNone

    End Sub
    ''' <summary>
    ''' Looks for a text box on the chart whose text contains sheetName and adds a hidden 1 by 1
    ''' label holding the name only if none exists, so repeated builds do not pile up labels.
    ''' </summary>
    Private Shared Sub SetChartIdHiddenLabel(ByVal chart As IChart, ByVal sheetName As String)
        Dim addLabel As Boolean = True

        Dim count As Integer = 0
        For count = 0 To chart.Shapes.Count - 1
            Dim currentShape As Interfaces.Excel.IShape = chart.Shapes.Item(count)
            If Not currentShape Is Nothing AndAlso currentShape.Type = Interfaces.Excel.MsoShapeType.msoTextBox AndAlso
                currentShape.TextFrame.Characters(Nothing, Nothing).Text.Contains(sheetName) Then
                addLabel = False
            End If
        Next

        If addLabel Then
            Dim newLabel As Interfaces.Excel.IShape = chart.Shapes.AddLabel(Interfaces.Excel.MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 1, 1)
            newLabel.TextFrame.Characters(Nothing, Nothing).Text = sheetName
            newLabel.Visible = Interfaces.Excel.MsoTriState.msoFalse
        End If

    End Sub
    ''' <summary>
    ''' Turns a cell into a formula string with an external absolute R1C1 reference, the form used
    ''' here for linked series names, data-label captions and the chart title, so they update with
    ''' the cell.
    ''' </summary>
    Private Shared Function GetCompatibleSeriesName(ByVal range As IRange) As String
        Return "=" & range.Address(True, True, XlReferenceStyle.xlR1C1, True)
    End Function

    ''' <summary>
    ''' Adds a marker-less scatter over the two scale points whose only visible parts are its
    ''' captions: 0 below the first point and the total quantity below the second. With quartiles
    ''' the primary category tick labels are hidden, leaving these captions as the axis end labels.
    ''' </summary>
    Private Shared Sub BuildXAxisScale(ByVal chart As IChart, ByVal xValues As IRange, ByVal yValues As IRange, ByVal quantityTotalRange As IRange, ByVal hasQuartiles As Boolean, nameRange As IRange)
        'Add new series and configure
        Dim currentInsightSheet As IWorksheet = quantityTotalRange.Worksheet

        Dim newSeries As ISeries = chart.SeriesCollection.NewSeries
        newSeries.ChartType = XlChartType.xlXYScatter
        newSeries.Name = GetCompatibleSeriesName(nameRange)
        newSeries.Values = yValues
        newSeries.XValues = xValues
        newSeries.MarkerStyle = XlMarkerStyle.xlMarkerStyleNone

        'add 'false' label first on the first point
        newSeries.Points.Item(0).ApplyDataLabels(XlDataLabelsType.xlDataLabelsShowValue, False, False, False, True, False, False, False, False, False)
        newSeries.DataLabels.Item(0).Position = XlDataLabelPosition.xlLabelPositionBelow
        newSeries.DataLabels.Item(0).Caption = "0"
        'add group total label second on the first point as this one overlaps
        newSeries.Points.Item(1).ApplyDataLabels(XlDataLabelsType.xlDataLabelsShowLabel, False, False, False, True, False, False, False, False, Nothing)
        newSeries.DataLabels.Item(1).Position = XlDataLabelPosition.xlLabelPositionBelow
        ' Linking the caption to the quantity sum cell keeps the right-end label equal to the
        ' total of all copied quantities.
        newSeries.DataLabels.Item(1).Caption = "=" & quantityTotalRange.Address(True, True, XlReferenceStyle.xlR1C1, True)
        newSeries.DataLabels.Item(0).Font.Name = font
        newSeries.DataLabels.Item(0).Font.Color = textColour
        newSeries.DataLabels.Item(1).Font.Name = font
        newSeries.DataLabels.Item(1).Font.Color = textColour

        chart.PlotArea.Top = chart.PlotArea.Top - 2

        If hasQuartiles = True Then
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).TickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNone
        End If

        ManageLegend(chart, True, True)

    End Sub

    ''' <summary>
    ''' Adds the item label series: a scatter at each item's band midpoint and stacked total, with
    ''' no markers, whose data labels are linked one by one to the item label cells and turned
    ''' upward above each point.
    ''' </summary>
    Private Shared Sub BuildSeriesLabels(ByVal chart As IChart, ByVal itemRange As IRange, ByVal xValues As IRange, ByVal yValues As IRange, ByVal seriesName As IRange)

        'Add new series and configure
        Dim currentInsightSheet As IWorksheet = itemRange.Worksheet

        Dim newSeries As ISeries = chart.SeriesCollection.NewSeries

        newSeries.ChartType = XlChartType.xlXYScatter
        newSeries.Name = GetCompatibleSeriesName(seriesName)
        newSeries.Values = yValues
        newSeries.XValues = xValues
        newSeries.MarkerForegroundColorIndex = 1
        newSeries.MarkerBackgroundColorIndex = 1
        newSeries.MarkerSize = 2

        newSeries.MarkerStyle = XlMarkerStyle.xlMarkerStyleNone

        Dim itemValues As Array = newSeries.Values
        Dim itemCaptions As Array = newSeries.XValues

        ' The series' Values are read back before captioning; an empty array stops here with
        ' InvalidOperationException before any label is touched.
        If itemValues.Length = 0 Then
            Throw New InvalidOperationException("Unable to set data labels.")
        End If

        Dim count As Integer = 0
        ' One pass per item row; ApplyDataLabels on the whole series runs on every pass, then
        ' label count is linked by an R1C1 formula to its cell, so rows with an empty label cell
        ' show no text.
        Do Until count >= (itemRange.Cells.Count)
            Dim currentCaption As String = "=" & itemRange.Cells.Item(count + 1, -1).Address(True, True, XlReferenceStyle.xlR1C1, True, Nothing)
            newSeries.ApplyDataLabels(XlDataLabelsType.xlDataLabelsShowLabel, False, False, False, True, False, False, False, False, Nothing)
            newSeries.DataLabels.Item(count).Position = XlDataLabelPosition.xlLabelPositionAbove
            newSeries.DataLabels.Item(count).Orientation = XlOrientation.xlUpward
            newSeries.DataLabels.Item(count).Caption = currentCaption
            newSeries.DataLabels.Item(count).Font.Name = font
            newSeries.DataLabels.Item(count).Font.Size = labelFontSize
            newSeries.DataLabels.Item(count).Font.Color = textColour
            count += 1
        Loop

        newSeries = Nothing
        ManageLegend(chart, True, True)
    End Sub

    ''' <summary>
    ''' Switches the legend on if needed while remembering whether it was on, counts the entries
    ''' after that, and lets CleanUpLegend remove entries; the return value reports whether the
    ''' legend had been on.
    ''' </summary>
    Private Shared Function ManageLegend(ByVal chart As IChart, ByVal deleteEntry As Boolean, ByVal isScatter As Boolean) As Boolean
        Dim legendOn As Boolean = True

        If chart.HasLegend = False Then
            chart.HasLegend = True
            legendOn = False
        End If

        Dim legendCount As Integer = chart.Legend.LegendEntries.Count

        CleanUpLegend(chart, legendCount, legendOn, deleteEntry, isScatter)

        Return legendOn

    End Function

    ''' <summary>
    ''' Same decisions as CleanUpLegend but with different entries removed: when deleting the
    ''' current entry it removes entry 2 rather than entry 1, and in the other non-scatter branch it
    ''' deletes the last entry from legendCount down to 3 and then entry 1.
    ''' </summary>
    Private Shared Sub CleanUpLegendExcel2003(ByVal chart As IChart, ByVal legendCount As Integer, ByVal legendOn As Boolean, ByVal deleteCurrent As Boolean, ByVal isScatter As Boolean)
        If Not isScatter Then
            ' This is predominately a Scatter Convert so this case won't arrise in a histogram chart
            If deleteCurrent Then
                If chart.HasLegend Then
                    If chart.Legend.LegendEntries.Count = 1 Then
                        chart.Legend.Delete()
                    Else
                        If chart.Legend.LegendEntries.Count > 1 Then
                            chart.Legend.LegendEntries(2).Delete()
                        End If
                    End If

                    If Not legendOn Then
                        chart.HasLegend = False
                    End If
                End If
            Else
                'this applies to the highlight series, it deletes the last entires as per the sfa convention
                If Not legendOn And chart.Legend.LegendEntries.Count > 1 Then
                    Dim legendIndex As Integer = 0
                    For legendIndex = legendCount To 3 Step -1
                        chart.Legend.LegendEntries(chart.Legend.LegendEntries.Count).Delete()
                    Next
                    chart.Legend.LegendEntries(1).Delete()
                End If
            End If
        Else
            If Not legendOn Then
                chart.HasLegend = False
            Else
                If chart.Legend.LegendEntries.Count = 1 Then
                    chart.Legend.Delete()
                Else
                    chart.Legend.LegendEntries(chart.Legend.LegendEntries.Count).Delete()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Three cases. Non-scatter with deleteCurrent: removes the legend if it has one entry, else
    ''' entry 1, then switches the legend off if it had been off. Non-scatter without deleteCurrent:
    ''' only when the legend had been off, deletes the last entry legendCount - 1 times, leaving
    ''' one. Scatter: switches the legend off if it had been off, else removes the last entry, or
    ''' the whole legend when only one remains.
    ''' </summary>
    Private Shared Sub CleanUpLegend(ByVal chart As IChart, ByVal legendCount As Integer, ByVal legendOn As Boolean, ByVal deleteCurrent As Boolean, ByVal isScatter As Boolean)
        If Not isScatter Then
            ' This is predominately a Scatter Convert so this case won't arrise in a histogram chart
            If deleteCurrent Then
                If chart.HasLegend Then
                    If chart.Legend.LegendEntries.Count = 1 Then
                        chart.Legend.Delete()
                    Else
                        chart.Legend.LegendEntries(1).Delete()
                    End If

                    If Not legendOn Then
                        chart.HasLegend = False
                    End If
                End If
            Else
                'this applies to the highlight series, it deletes the last entires as per the sfa convention
                If Not legendOn And chart.Legend.LegendEntries.Count > 1 Then
                    Dim legendIndex As Integer = 0
                    For legendIndex = legendCount To 2 Step -1
                        chart.Legend.LegendEntries(chart.Legend.LegendEntries.Count).Delete()
                    Next
                End If
            End If
        ElseIf Not legendOn Then
            chart.HasLegend = False
        Else
            If chart.Legend.LegendEntries.Count = 1 Then
                chart.Legend.Delete()
            Else
                chart.Legend.LegendEntries(chart.Legend.LegendEntries.Count).Delete()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure throws with a user-facing message; none of them
    ''' writes to the workbook.
    ''' </summary>
    Private Shared Sub Validate(ByVal mines As List(Of String), ByVal quantity As List(Of String), ByVal prices As List(Of List(Of String)), _
    ByVal hasQuartiles As Boolean, ByVal highlightCount As Integer)
        If Application.ActiveSheet.ProtectContents Then
            Throw New Exception("The active worksheet is currently protected. Charts cannot be created on a protected worksheet.")
        End If
        If mines.Count > total Then
            Throw New Exception("The data you have selected currently exceeds the maximum items. Please reduce the number of items.")
        End If

        ' Convert.ToInt32(True) is 1, so quartiles count as 3 extra series: 4 price ranges, 2
        ' highlights and quartiles give 9.
        If prices.Count + highlightCount + Convert.ToInt32(hasQuartiles) * 3 > 256 Then
            Throw New Exception("The data you have selected currently exceeds the maximum number of series allowed for an Excel chart. Please reduce your ranges accordingly.")
        End If

        Dim columnCount As Integer = Application.ActiveSheet.Columns(0).ColumnCount

        If mines.Count >= columnCount Then
            Throw New Exception("The current item range is too big to build a chart")
        End If

        ' Or evaluates every test, and any empty list throws.
        If (mines.Count <= 0 Or quantity.Count <= 0 Or prices.Count <= 0) Then
            Throw New Exception("To create a cost curve chart an item range, quantity range and at least 1 price range must be defined.")
        End If

        'Test X Axis values
        For Each unitQuantityCell In quantity
            ' Each quantity address is evaluated, and only results that come back as ranges go on
            ' to the ISERROR test.
            Dim cellValue As Object = Application.Evaluate(unitQuantityCell)
            If TypeOf cellValue Is IRange Then
                ' A cell for which the worksheet ISERROR function is true counts as an error value.
                If CBool(Application.Evaluate($"ISERROR({unitQuantityCell})")) Then
                    Throw New Exception("The x axis range you defined contains errors, please ensure every cell in the range has valid value.")
                End If
            End If

        Next

        'Check the ranges are the same size
        If Not (mines.Count > 0 And quantity.Count > 0 And prices.TrueForAll(Function(p) p.Count = mines.Count)) Then
            Throw New Exception("Please ensure all ranges are the same size.")
        End If


    End Sub

    ''' <summary>
    ''' Reads MaximumSeries cells downward from startRange, taking each cell's value text or
    ''' #NORANGE# when the value is Nothing, then adds the label-series texts so DeleteInsightSeries
    ''' also recognises the item label and quartile series.
    ''' </summary>
    Private Shared Function GetInsightSeriesNames(ByVal startRange As IRange) As IEnumerable(Of String)

        'Need to get all of the series name ranges here and drop them into the rangeNames section

        Dim rangeNames As New List(Of String)

        Dim seriesIndex As Integer = 0
        For seriesIndex = 1 To MaximumSeries
            If Not startRange.Value(XlRangeValueDataType.xlRangeValueDefault) Is Nothing Then
                rangeNames.Add(startRange.Value(XlRangeValueDataType.xlRangeValueDefault).ToString)
            Else
                rangeNames.Add("#NORANGE#")
            End If
            startRange = startRange.Offset(1, 0)
        Next

        Dim xAxisRangeName As String = "Insight Labels"
        Dim errorBarsLabelRangeName As String = "Insight Error Bar Labels"

        rangeNames.Add(xAxisRangeName)
        rangeNames.Add(errorBarsLabelRangeName)

        Return rangeNames

    End Function

    Private Shared Sub DeleteInsightSeries(ByVal chart As IChart)
        Dim startSeriesNameRange As IRange = Application.Range(SeriesNames).Offset(1, 1)
        Dim startHightlightSeriesNameRange As IRange = Application.Range(HightlightSeriesNames).Offset(1, 1)
        Dim rangeNames As IEnumerable(Of String) = GetInsightSeriesNames(startSeriesNameRange)
        Dim highlightrangeNames As IEnumerable(Of String) = GetInsightSeriesNames(startHightlightSeriesNameRange)

        ' Walks from the last index down so deleting a series does not shift the indices still to
        ' be visited. A series goes when its Name equals a text read from the name cells or is X
        ' Axis Series, which matches the series a previous build named from those cells.
        For billyJo = chart.SeriesCollection(Nothing).Count - 1 To 0 Step -1
            Dim seriesToTest As ISeries = chart.SeriesCollection(Nothing).Item(billyJo)
            If rangeNames.Contains(seriesToTest.Name) Or highlightrangeNames.Contains(seriesToTest.Name) Or seriesToTest.Name = "X Axis Series" Then
                seriesToTest.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one stacked-area series with the display values and cumulative x values, names it by a
    ''' link to seriesNameRange, and fills it with a solid colour and a hairline border.
    ''' </summary>
    Private Shared Sub BuildSeries(ByVal chart As IChart, ByVal yAxis As IRange, ByVal xAxis As IRange, ByVal colour As Integer, ByVal seriesName As Object, ByVal seriesNameRange As IRange)

        Dim newSeries As ISeries = chart.SeriesCollection.NewSeries

        newSeries.ChartType = XlChartType.xlAreaStacked

        newSeries.Values = yAxis
        newSeries.XValues = xAxis

        newSeries.Name = GetCompatibleSeriesName(seriesNameRange)
        ' A name cell whose text contains Y Axis Series or Y Axis Highlight Series takes
        ' ManageLegend's deleteEntry branch; any other name takes the branch that acts only when
        ' the legend had been off.
        If seriesNameRange.Value(XlRangeValueDataType.xlRangeValueDefault).ToString.Contains("Y Axis Series") Or seriesNameRange.Value(XlRangeValueDataType.xlRangeValueDefault).ToString.Contains("Y Axis Highlight Series") Then
            ManageLegend(chart, True, False)
        Else
            ManageLegend(chart, False, False)

        End If

        newSeries.Interior.Color = colour
        newSeries.Interior.Pattern = XlPattern.xlPatternSolid
        newSeries.Border.ColorIndex = 2
        newSeries.Border.Weight = XlBorderWeight.xlHairline

    End Sub

    ''' <summary>
    ''' Each of total rows gets INDEX into the named range at its row number, or an empty string
    ''' when that index is past the end of the range or the source cell is an error; the returned
    ''' range covers the first 50 rows through the literal 49.
    ''' </summary>
    Private Shared Function CopySourceData(ByVal blank As IRange, ByVal data As List(Of String), ByVal rangeName As String) As IRange
        Dim countIndex As Integer = 0

        Do Until countIndex >= total

            Dim index As String = $"INDEX({rangeName},{countIndex + 1})"
            Dim Errorcorrection As String = $"=IF(ISERROR({index}),"""",{index})"
            blank.Offset(countIndex, 0).Formula = Errorcorrection
            countIndex = countIndex + 1

        Loop

        Return Application.Range(blank, blank.Offset(49, 0))
    End Function

    ''' <summary>
    ''' Sets the primary category axis up without gridlines or tick labels, then with quartiles adds
    ''' dashed major gridlines in LineColourIndex and without them deletes the axis; the primary
    ''' value axis gets the chart font, size and text colour.
    ''' </summary>
    Private Shared Sub SetCategoryAxis(ByVal chart As IChart, ByVal type As XlCategoryType, ByVal unitScale As XlTimeUnit,
        ByVal axisSum As Object, ByVal hasQuartiles As Boolean, editMode As Boolean)

        chart.HasAxis(XlAxisType.xlCategory, XlAxisGroup.xlPrimary) = True
        Dim axis As IAxis = chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary)
        axis.CategoryType = type
        axis.AxisBetweenCategories = False
        ' Gridlines fall on multiples of 2500, the quarter points computed in BuildCurveChart for
        ' a Scaling of 10000; those points follow the Scaling cell while this unit is fixed, so
        ' the two coincide only at that Scaling.
        axis.MajorUnit = 2500
        axis.MajorUnitScale = unitScale

        axis.HasMinorGridlines = False
        axis.HasMajorGridlines = False

        axis.TickLabels.Orientation = XlTickLabelOrientation.xlTickLabelOrientationUpward
        axis.TickLabels.NumberFormat = "General"
        axis.TickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNone

        If hasQuartiles = False Then
            axis.Delete()
        End If

        axis = Nothing


        If hasQuartiles = True Then
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).HasMajorGridlines = True
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).MajorGridlines.Border.LineStyle = XlLineStyle.xlDash
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).MajorGridlines.Border.ColorIndex = LineColourIndex
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).TickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNone
            If GetExcelVersion(chart.Application) = 12.0 Then
                chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).MajorGridlines.Format.Line.Weight = 1.25
            End If
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).TickLabels.Font.Name = font
        Else
            chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary).HasMajorGridlines = False
        End If

        With chart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary)
            .HasMinorGridlines = False
            .HasMajorGridlines = False
            .TickLabels.Font.Name = font
            .TickLabels.Font.Size = axisLabelSize
            .TickLabels.Font.Color = textColour
        End With

    End Sub

    ''' <summary>
    ''' A range title is linked with an R1C1 formula so it follows the cell; anything else is
    ''' evaluated as a worksheet expression with Application.Evaluate, and the result's text becomes
    ''' a static title.
    ''' </summary>
    Private Shared Sub SetChartTitle(ByVal chart As IChart, ByVal chartTitle As Object, ByVal originalWorksheet As IWorksheet)
        chart.HasTitle = True

        If TypeOf chartTitle Is IRange Then
            chart.ChartTitle.Caption = GetCompatibleSeriesName(DirectCast(chartTitle, IRange))
        Else
            Dim title As Object = Application.Evaluate(chartTitle.ToString)
            chart.ChartTitle.Text = title.ToString
        End If

        chart.ChartTitle.Font.Name = font
        chart.ChartTitle.Font.Color = textColour
    End Sub

    ''' <summary>
    ''' Returns one external absolute A1 address per cell in Cells order; Nothing is not an IRange
    ''' under TypeOf, so it gives an empty list.
    ''' </summary>
    Private Shared Function GetRangeAddressList(ByVal range As IRange) As List(Of String)
        Dim rangeAddressList As New List(Of String)
        If TypeOf (range) Is IRange Then
            Dim counter As Integer = 1
            For counter = 1 To range.Cells.Count
                rangeAddressList.Add(range.Cells.Item(counter, -1).Address(True, True, XlReferenceStyle.xlA1, True))
            Next

        End If
        Return rangeAddressList

    End Function

End Class
