' Builds a formatted summary worksheet in the active workbook that reports the result of an
' upload. The report has a header block of connection details, timings and totals, followed by a
' detail grid. The grid holds one status row per uploaded sheet, an optional cancellation row, and
' one row per recorded error. Instances come only from the two shared factory functions, which set
' the sheet name, title and log link; callers then call Create. Create inserts a new sheet after
' the last one, then formats it, fills the summary, fills the grid and sizes the columns, all
' between the state manager's SetToManual and a RestoreFromManual in Finally. The row constants
' fix the layout that the formatting and printing methods share.
Imports Fenmetia.Insight.Interfaces.Excel

Friend Class UploadSummarySheet
    ''' <summary>
    ''' Row layout of the sheet. Format also uses hard-coded addresses (A1:E1, B3:D10, C3:D10,
    ''' B13:D13) that match these values, so changing a constant means changing those addresses too.
    ''' </summary>
    Private Const TitleRow As Integer = 1
    Private Const UserNameRow As Integer = 3
    Private Const NetSuiteURLRow As Integer = 4
    Private Const NetSuiteAccountIdRow As Integer = 5
    Private Const StartedDateRow As Integer = 6
    Private Const FinishedDateRow As Integer = 7
    Private Const DurationRow As Integer = 8
    Private Const TotalRow As Integer = 9
    Private Const ErrorCountRow As Integer = 10
    Private Const ErrorHyperlinkRow As Integer = 12
    Private Const DetailGridHeaderRow As Integer = 13
    Private Const DetailGridStartingRow As Integer = 14

    ''' <summary>
    ''' Appended to the credentials' SystemUrl by both factories to form the hyperlink target
    ''' written into the summary.
    ''' </summary>
    Private Const WebServicesUsageLog As String = "/app/webservices/syncstatus.nl"

    Public ReadOnly Property UploadResults As UploadResults
        Get
            Return _UploadResults
        End Get
    End Property

    Private ReadOnly Property Application As IApplication
        Get
            Return _Application
        End Get
    End Property

    Private ReadOnly Property StartDate As DateTime
        Get
            Return _StartDate
        End Get
    End Property

    Private ReadOnly Property WebservicesCredentials As NetSuiteWebServiceCredential
        Get
            Return _WebservicesCredentials
        End Get
    End Property

    ''' <summary>
    ''' Both factories overwrite the title, sheet name and link text, while the URL and account
    ''' labels always keep these defaults.
    ''' </summary>
    Private Property TitleText As String = "Upload Summary"
    Private Property SystemUrlText As String = "System URL"
    Private Property AccountNumberText As String = "Account Number"
    Private Property ErrorHyperlinkText As String = "Web Services Log"

    ''' <summary>
    ''' The constructor never assigns this, so only the factory functions give it a value.
    ''' </summary>
    Private Property ErrorHyperlinkUrl As String

    Private Property SheetNameText As String = "Upload Summary"

    Private _UploadResults As UploadResults
    Private _Application As IApplication
    Private _StartDate As DateTime
    Private _WebservicesCredentials As NetSuiteWebServiceCredential

    ''' <summary>
    ''' Private, so the factories are the only way to build an instance. A missing application or
    ''' missing results is rejected, but the credentials are stored without a check.
    ''' </summary>
    Private Sub New(application As IApplication, uploadResults As UploadResults, webservicesCredentials As NetSuiteWebServiceCredential, startDate As DateTime)
        If application Is Nothing Then
            Throw New ArgumentNullException(NameOf(application))
        End If

        If uploadResults Is Nothing Then
            Throw New ArgumentNullException(NameOf(uploadResults))
        End If

        _Application = application
        _WebservicesCredentials = webservicesCredentials
        _UploadResults = uploadResults
        _StartDate = startDate
    End Sub

    ''' <summary>
    ''' Budget variant: sets budget-specific sheet and title text and builds the link as SystemUrl
    ''' plus the usage log path.
    ''' </summary>
    Public Shared Function NewBudgetPostingSummarySheet(application As IApplication, uploadResults As UploadResults, webservicesCredentials As NetSuiteWebServiceCredential, startDate As DateTime) As UploadSummarySheet
        Return New UploadSummarySheet(application, uploadResults, webservicesCredentials, startDate) With {
            .SheetNameText = "Budget Upload Summary",
            .TitleText = "NetSuite Budget Upload Summary",
            .ErrorHyperlinkText = "NetSuite Web Services Usage Log",
            .ErrorHyperlinkUrl = webservicesCredentials.SystemUrl & WebServicesUsageLog
        }
    End Function

    ''' <summary>
    ''' Journal variant: identical to the budget factory apart from the sheet name and title.
    ''' </summary>
    Public Shared Function NewJournalPostingSummarySheet(application As IApplication, uploadResults As UploadResults, webservicesCredentials As NetSuiteWebServiceCredential, startDate As DateTime) As UploadSummarySheet
        Return New UploadSummarySheet(application, uploadResults, webservicesCredentials, startDate) With {
            .SheetNameText = "Journal Summary",
            .TitleText = "NetSuite Journal Summary",
            .ErrorHyperlinkText = "NetSuite Web Services Usage Log",
            .ErrorHyperlinkUrl = webservicesCredentials.SystemUrl & WebServicesUsageLog
        }
    End Function
    Public Sub Create()
        ' Runs before the sheet is inserted, so a failed check leaves the workbook untouched.
        Validate()

        Dim manager As New ExcelStateManager With {.RestoreSelection = False}

        Try
            ' Restored in Finally, so an exception while building the sheet still returns the
            ' application from manual mode.
            manager.SetToManual()

            Dim worksheet As IWorksheet


            worksheet = InsertWorksheet()

            ' Formatting comes first so the merges and text number formats are in place before
            ' values are written. ResizeColumns comes last so AutoFit measures the written
            ' content.
            Format(worksheet)
            PrintSummary(worksheet)
            PrintDetail(worksheet)
            ResizeColumns(worksheet)
        Finally
            manager.RestoreFromManual()
        End Try

    End Sub

    Protected Overridable Sub Validate()
        If Application Is Nothing Then
            Throw New InvalidOperationException("Application has not been set.")
        End If
    End Sub

    ''' <summary>
    ''' Each label range spans columns B:C of one row, so assigning a two-element array puts the
    ''' label in B and the value in C. The Using block disposes every range when the method ends.
    ''' </summary>
    Private Sub PrintSummary(worksheet As IWorksheet)
        Using titleRange As IRange = worksheet.Range(TitleRow, 2),
            userNameLabelRange As IRange = worksheet.Range(UserNameRow, UserNameRow, 2, 3),
            urlLabelRange As IRange = worksheet.Range(NetSuiteURLRow, NetSuiteURLRow, 2, 3),
            accountNumberLabelRange As IRange = worksheet.Range(NetSuiteAccountIdRow, NetSuiteAccountIdRow, 2, 3),
            startedDateRange As IRange = worksheet.Range(StartedDateRow, StartedDateRow, 2, 3),
            endDateRange As IRange = worksheet.Range(FinishedDateRow, FinishedDateRow, 2, 3),
            durationRange As IRange = worksheet.Range(DurationRow, DurationRow, 2, 3),
            totalRange As IRange = worksheet.Range(TotalRow, TotalRow, 2, 3),
            errorCountRange As IRange = worksheet.Range(ErrorCountRow, ErrorCountRow, 2, 3),
            hyperlinkRange As IRange = worksheet.Range(ErrorHyperlinkRow, 4)

            Dim startDate As DateTime = Me.StartDate
            ' The end time is taken when the summary is printed. For a start of 09:58:30 and now
            ' of 10:01:05, the duration is written as "00:02:35".
            Dim endDate As DateTime = Now
            Dim duration As String = endDate.Subtract(startDate).ToString("hh\:mm\:ss")

            ' Written to B1, which Format merged across B1:D1.
            titleRange.Value(XlRangeValueDataType.xlRangeValueDefault) = $"{TitleText} - {startDate}"

            userNameLabelRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"User Name", WebservicesCredentials.UserName}
            urlLabelRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {SystemUrlText, WebservicesCredentials.SystemUrl}
            accountNumberLabelRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {AccountNumberText, WebservicesCredentials.AccountNumber}
            startedDateRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Started", startDate.ToString()}
            endDateRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Finished", endDate.ToString()}
            durationRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Duration", duration}
            ' Format set the total and error rows to text format, so these counts are stored as
            ' text and left-aligned.
            totalRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Total", UploadResults.TotalSuccessCount}
            errorCountRange.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Errors", UploadResults.TotalErrorCount}

            ' Writes an Excel HYPERLINK formula into D12, with the factory-built URL as the target
            ' and ErrorHyperlinkText as the visible label.
            hyperlinkRange.Formula = "=HYPERLINK(""" & ErrorHyperlinkUrl & """,""" & ErrorHyperlinkText & """)"
            hyperlinkRange.Font.Size = 8

        End Using
    End Sub

    ''' <summary>
    ''' Headers go on row 13 and values start on row 14.
    ''' </summary>
    Private Sub PrintDetail(worksheet As IWorksheet)
        PrintDetailHeaders(worksheet)
        PrintDetailValues(worksheet)
    End Sub

    Private Sub PrintDetailHeaders(worksheet As IWorksheet)
        Using sheetNameRange As IRange = worksheet.Range(DetailGridHeaderRow, 2),
            statusRange As IRange = worksheet.Range(DetailGridHeaderRow, 3),
            messageRange As IRange = worksheet.Range(DetailGridHeaderRow, 4)

            sheetNameRange.Value(XlRangeValueDataType.xlRangeValueDefault) = "Sheet"
            statusRange.Value(XlRangeValueDataType.xlRangeValueDefault) = "Status"
            messageRange.Value(XlRangeValueDataType.xlRangeValueDefault) = "Message"
        End Using
    End Sub

    Private Sub Format(worksheet As IWorksheet)
        ' Columns A to E get a light grey fill. From column F, End(xlToRight) extends the range
        ' across the rest of the used columns, which get a dark grey fill.
        worksheet.Range("A:E").Interior.Color = Colors.LightGrey
        worksheet.Range(worksheet.Columns(6), worksheet.Columns(6).End(xlDirection.xlToRight)).Interior.Color = Colors.DarkGrey

        Dim titleFont As IFont = worksheet.Range("A1:E1").Font
        With titleFont
            .Size = 18
            .Color = Colors.White
            .Bold = True
        End With

        worksheet.Range("A1:E1").Interior.Color = Colors.NetSuiteBlue
        worksheet.Rows(TotalRow).NumberFormat = "@"
        worksheet.Rows(ErrorCountRow).NumberFormat = "@"
        ' Merge(True) merges each row separately. B1:D1 becomes one title cell, and C3:D10 becomes
        ' eight single-row C:D cells for the values, leaving column B for the labels.
        worksheet.Range("B1:D1").Merge(True)
        worksheet.Range("C3:D10").Merge(True)

        ' A white box with a thin outer border around the summary block, rows 3 to 10, columns B
        ' to D.
        Using middleRange As IRange = worksheet.Range("B3:D10")
            middleRange.Interior.Color = Colors.White
            middleRange.Borders(XlBordersIndex.xlEdgeTop).Weight = Interfaces.Excel.XlBorderWeight.xlThin
            middleRange.Borders(XlBordersIndex.xlEdgeLeft).Weight = Interfaces.Excel.XlBorderWeight.xlThin
            middleRange.Borders(XlBordersIndex.xlEdgeRight).Weight = Interfaces.Excel.XlBorderWeight.xlThin
            middleRange.Borders(XlBordersIndex.xlEdgeBottom).Weight = Interfaces.Excel.XlBorderWeight.xlThin
        End Using

        worksheet.Rows(TotalRow).HorizontalAlignment = XlHAlign.xlHAlignLeft
        worksheet.Rows(ErrorCountRow).HorizontalAlignment = XlHAlign.xlHAlignLeft
        worksheet.Rows(ErrorHyperlinkRow).HorizontalAlignment = XlHAlign.xlHAlignRight

        worksheet.Rows(DetailGridHeaderRow).Font.Bold = True
        ' Shades only the grid's three header cells on DetailGridHeaderRow.
        worksheet.Range("B13:D13").Interior.Color = Colors.Grey
    End Sub

    ''' <summary>
    ''' Columns A and E are narrow margins, and B and C fit their content plus 2 of padding. Column
    ''' D fits its content but is at least 70, so an autofit width of 45 becomes 70 while 90 stays
    ''' 90.
    ''' </summary>
    Private Sub ResizeColumns(worksheet As IWorksheet)
        worksheet.Columns(1).ColumnWidth = 2

        worksheet.Columns(2).AutoFit()
        worksheet.Columns(2).ColumnWidth = worksheet.Columns(2).ColumnWidth + 2

        worksheet.Columns(3).AutoFit()
        worksheet.Columns(3).ColumnWidth = worksheet.Columns(3).ColumnWidth + 2

        worksheet.Columns(4).AutoFit()
        If worksheet.Columns(4).ColumnWidth < 70 Then
            worksheet.Columns(4).ColumnWidth = 70
        End If

        worksheet.Columns(5).ColumnWidth = 2
    End Sub

    Private Sub PrintDetailValues(worksheet As IWorksheet)
        ' Tracks the first free row as sections are appended in order: status rows, the optional
        ' cancellation row, then error rows.
        Dim nextStartingRow As Integer = DetailGridStartingRow


        If UploadResults.UploadSheetResults.Count > 0 Then
            Dim warningRows As New List(Of Integer)
            Dim rowNumber As Integer = 0
            ' Sized by SheetCount but filled by iterating UploadSheetResults, so the two must
            ' agree in count.
            Dim values(UploadResults.SheetCount - 1, 2) As String

            For Each Upload As UploadSheetResult In UploadResults.UploadSheetResults.Values()
                Dim sheetName As String = Upload.SheetName
                Dim count As Integer = Upload.SuccessCount


                values(rowNumber, 0) = sheetName

                Dim status As String = "Success"
                If Upload.Errors.Count > 0 Then
                    ' Stored 1-based because tableRange.Cells indexes relative to the range's
                    ' top-left cell. The first sheet is therefore row 1.
                    warningRows.Add(rowNumber + 1)
                    status = "Warning"
                End If

                values(rowNumber, 1) = status
                values(rowNumber, 2) = $"{count} records posted"

                rowNumber += 1
            Next

            ' Spans B14 to D(13 + SheetCount). With 3 sheets this is B14:D16, and nextStartingRow
            ' becomes 17.
            Using tableRange As IRange = worksheet.Application.Range(worksheet.Cells(nextStartingRow, 2), worksheet.Cells(UploadResults.SheetCount - 1 + nextStartingRow, 4))
                tableRange.Value(XlRangeValueDataType.xlRangeValueDefault) = values
                nextStartingRow = tableRange.RowLast + 1

                tableRange.Interior.Color = Colors.White
                ' The whole status column (column C) turns green, then the loop recolours the
                ' warning rows orange.
                tableRange.Columns(2).Cells.Font.Color = Colors.Success

                For Each Row As Integer In warningRows
                    tableRange.Cells(Row, 2).Font.Color = Colors.Warning
                Next
            End Using
        Else
            ' With no sheet results, a single placeholder row is written: an empty sheet cell,
            ' "Warning" in orange, and "0 records posted".
            Dim values(0, 2) As String
            values(0, 1) = "Warning"
            values(0, 2) = $"{0} records posted"

            Using tableRange As IRange = worksheet.Application.Range(worksheet.Cells(nextStartingRow, 2), worksheet.Cells(0 + nextStartingRow, 4))
                tableRange.Value(XlRangeValueDataType.xlRangeValueDefault) = values
                nextStartingRow = tableRange.RowLast + 1

                tableRange.Interior.Color = Colors.White
                tableRange.Columns(2).Cells.Font.Color = Colors.Success

                tableRange.Cells(1, 2).Font.Color = Colors.Warning
            End Using
        End If

        'if the process was cancelled, then print it after all posted records
        If UploadResults.IsCancelled Then
            ' The sheet cell is left blank because the cancellation does not belong to any one
            ' sheet.
            Dim cancelledValues() As String = {"", "Cancelled", $"User cancelled the upload"}

            ' A single row from B to D at the next free row. nextStartingRow then advances past it
            ' so the error rows follow.
            Using cancellationRange As IRange = worksheet.Range(nextStartingRow, nextStartingRow, 2, 4)
                cancellationRange.Value(XlRangeValueDataType.xlRangeValueDefault) = cancelledValues
                cancellationRange.Interior.Color = Colors.White

                nextStartingRow = cancellationRange.RowLast + 1
            End Using
        End If

        ' Errors are grouped by sheet in the collection's enumeration order. Sheets with no errors
        ' write nothing.
        For Each Upload As UploadSheetResult In UploadResults.UploadSheetResults.Values()
            Dim errorCount As Integer = Upload.Errors.Count

            If errorCount > 0 Then
                ' One row per error with three columns (sheet, type, message). For 2 errors
                ' starting at row 17, the range is B17:D18 and the next free row becomes 19.
                Dim errorValues(errorCount - 1, 2) As String

                For rowNumber As Integer = 0 To errorCount - 1
                    Dim e As UploadError = Upload.Errors(rowNumber)

                    errorValues(rowNumber, 0) = Upload.SheetName
                    errorValues(rowNumber, 1) = e.Type
                    ' Message text has a leading space and the form " CodeName (Code) - Message".
                    errorValues(rowNumber, 2) = $" {e.CodeName} ({e.Code}) - {e.Message}"
                Next

                Using errorRange As IRange = worksheet.Application.Range(worksheet.Cells(nextStartingRow, 2), worksheet.Cells(errorValues.GetLength(0) - 1 + nextStartingRow, 4))
                    errorRange.Value(XlRangeValueDataType.xlRangeValueDefault) = errorValues
                    errorRange.Interior.Color = Colors.White
                    errorRange.Columns(2).Cells.Font.Color = Colors.Error

                    nextStartingRow = errorRange.RowLast + 1
                End Using
            End If
        Next

    End Sub

    ''' <summary>
    ''' Asks ExcelSheetManager to insert a sheet named SheetNameText after the workbook's last
    ''' worksheet. It then looks the new sheet up by the name the helper returns.
    ''' </summary>
    Private Function InsertWorksheet() As IWorksheet
        Dim sheetCodeName As String = ExcelSheetManager.InsertSheet(
            Application.ActiveWorkbook,
            SheetNameText,
            Nothing,
            Application.ActiveWorkbook.Worksheets.Last(), 'insert after last sheet
            False)

        Return Application.ActiveWorkbook.Worksheets(sheetCodeName)
    End Function

    ''' <summary>
    ''' Fill and font colours as packed RGB values held as Object, so each can be assigned directly
    ''' to a Color property.
    ''' </summary>
    Private Class Colors
        Friend Shared ReadOnly [Error] As Object = RGB(192, 0, 0)
        Friend Shared ReadOnly Black As Object = RGB(0, 0, 0)
        Friend Shared ReadOnly Grey As Object = RGB(217, 217, 217)
        Friend Shared ReadOnly NetSuiteBlue As Object = RGB(0, 32, 96)
        Friend Shared ReadOnly Success As Object = RGB(85, 131, 53)
        Friend Shared ReadOnly Warning As Object = RGB(226, 140, 0)
        Friend Shared ReadOnly White As Object = RGB(255, 255, 255)
        Friend Shared ReadOnly LightGrey As Object = RGB(242, 242, 242)
        Friend Shared ReadOnly DarkGrey As Object = RGB(174, 170, 170)
    End Class
End Class
