' Builds a "Budget Upload Summary" worksheet at the end of the active workbook from a finished,
' cancelled or failed NetSuite budget upload. Create checks state, puts Excel into manual mode
' through ExcelStateManager, inserts the sheet, formats it, writes the summary block, writes the
' detail grid, and sizes the columns last. The row constants and the fixed A1-style addresses in
' Format describe the same layout, so moving a row means changing both. PrintSummary sets _endDate
' and _durationString, and only PrintSummary reads them. Manual mode is restored in a Finally
' block even when a step throws.
Imports System.Drawing
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.NetSuite.WebServices
Imports Fenmetia.Insight.Win32

Friend NotInheritable Class BudgetUploadSummarySheet
	''' <summary>
	''' Appended to the NetSuite URL to build the target of the hyperlink in PrintSummary.
	''' </summary>
	Private Const _webServicesUsageLog As String = "/app/webservices/syncstatus.nl"
	''' <summary>
	''' Summary rows 3 to 10 are also hard-coded as "B3:D10" and "C3:D10" in Format, so these values
	''' must stay inside that block.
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
	''' <summary>
	''' Detail rows start directly below the header row, and PrintDetailValues grows downward from
	''' here.
	''' </summary>
	Private Const DetailGridStartingRow As Integer = 14

	Private _application As IApplication
	Private _netSuiteUrl As String
	Private _startDate As DateTime
	Private _endDate As DateTime
	Private _durationString As String
	Private _budgetUploadResults As BudgetUploadResults
	Private _webservicesCredentials As WebServicesCredentials

	''' <summary>
	''' Throws ArgumentNullException for a missing application or results, and caches the URL from
	''' the credentials so Validate can check it. The end time is not known yet; PrintSummary sets
	''' it.
	''' </summary>
	Public Sub New(ByVal application As IApplication,
				   ByVal budgetUploadResults As BudgetUploadResults,
				   ByVal webservicesCredentials As WebServicesCredentials,
				   ByVal startDate As Date)

		If application Is Nothing Then Throw New ArgumentNullException("application")
		If budgetUploadResults Is Nothing Then Throw New ArgumentNullException("budgetUploadResults")

		_application = application
		_webservicesCredentials = webservicesCredentials
		_netSuiteUrl = webservicesCredentials.NetSuiteUrl

		_budgetUploadResults = budgetUploadResults
		_startDate = startDate
	End Sub

	''' <summary>
	''' Format runs before any values are written, so the text number format on the total and error
	''' rows is already in place when the counts arrive.
	''' </summary>
	Public Sub Create()
		Validate()

		Dim stateManager As New ExcelStateManager
		stateManager.RestoreSelection = False
		' The Finally block restores Excel from manual mode even if inserting or writing throws.
		Try
			stateManager.SetToManual()

			Dim worksheet As IWorksheet = InsertWorksheet()
			Format(worksheet)
			PrintSummary(worksheet)

			PrintDetail(worksheet)

			ResizeColumns(worksheet)
		Finally
			stateManager.RestoreFromManual()
		End Try
	End Sub

	''' <summary>
	''' Runs before any sheet is inserted, so a blank URL throws InvalidOperationException and
	''' leaves the workbook unchanged.
	''' </summary>
	Private Sub Validate()
		If _application Is Nothing Then Throw New InvalidOperationException("Application has not been set.")
		If String.IsNullOrWhiteSpace(_netSuiteUrl) Then Throw New InvalidOperationException("NetSuite Url has not been set.")
	End Sub

	Private Sub PrintSummary(ByVal worksheet As IWorksheet)
		' Each summary range spans two cells, B and C, and takes a two-element label/value array.
		' The early Return inside the nested Using blocks still disposes every range.
		Using title As IRange = worksheet.Range(TitleRow, 2)
			Using userName As IRange = worksheet.Range(UserNameRow, UserNameRow, 2, 3)
				Using netSuiteUrl As IRange = worksheet.Range(NetSuiteURLRow, NetSuiteURLRow, 2, 3)
					Using netSuiteAccountId As IRange = worksheet.Range(NetSuiteAccountIdRow, NetSuiteAccountIdRow, 2, 3)
						Using startedDate As IRange = worksheet.Range(StartedDateRow, StartedDateRow, 2, 3)
							Using finishedDate As IRange = worksheet.Range(FinishedDateRow, FinishedDateRow, 2, 3)
								Using duration As IRange = worksheet.Range(DurationRow, DurationRow, 2, 3)
									Using total As IRange = worksheet.Range(TotalRow, TotalRow, 2, 3)
										Using errors As IRange = worksheet.Range(ErrorCountRow, ErrorCountRow, 2, 3)
											Using errorHyperlink As IRange = worksheet.Range(ErrorHyperlinkRow, 4)
												Dim startTime As DateTime = _startDate
												_endDate = Now()
												' The custom TimeSpan format shows only the hours
												' component, so days are dropped; for example, 1 day
												' 2:03:04 prints as "02:03:04".
												_durationString = _endDate.Subtract(startTime).ToString("hh\:mm\:ss")

												title.Value(XlRangeValueDataType.xlRangeValueDefault) = "NetSuite Budget Upload Summary - " & startTime.ToString()

												' The label lands in column B and the value in C.
												' Format has merged C and D on each row, so the
												' value spans C:D.
												userName.Value(XlRangeValueDataType.xlRangeValueDefault) = {"User Name", _webservicesCredentials.UserName}
												netSuiteUrl.Value(XlRangeValueDataType.xlRangeValueDefault) = {"NetSuite URL", _webservicesCredentials.NetSuiteUrl}
												netSuiteAccountId.Value(XlRangeValueDataType.xlRangeValueDefault) = {"NetSuite Account Id", _webservicesCredentials.AccountNumber}
												startedDate.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Started", startTime.ToString()}
												finishedDate.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Finished", _endDate.ToString()}
												duration.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Duration", _durationString}
												total.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Total", _budgetUploadResults.TotalBudgetCount}
												errors.Value(XlRangeValueDataType.xlRangeValueDefault) = {"Errors", _budgetUploadResults.TotalErrorCount}

												' The formula in D12 links to the URL followed by
												' the usage log path. Format right-aligns row 12.
												errorHyperlink.Formula = "=HYPERLINK(""" & _netSuiteUrl & _webServicesUsageLog & """,""NetSuite Web Services Usage Log"")"
												errorHyperlink.Font.Size = 8

												Return
											End Using
										End Using
									End Using
								End Using
							End Using
						End Using
					End Using
				End Using
			End Using
		End Using
	End Sub

	Private Sub PrintDetail(ByVal worksheet As IWorksheet)
		PrintDetailHeaders(worksheet)
		PrintDetailValues(worksheet)
	End Sub

	Private Sub PrintDetailHeaders(ByVal worksheet As IWorksheet)
		' The three header cells, B13 to D13, are bolded and filled grey by Format.
		Using dataSheetHeader As IRange = worksheet.Range(DetailGridHeaderRow, 2)
			Using statusHeader As IRange = worksheet.Range(DetailGridHeaderRow, 3)
				Using messageHeader As IRange = worksheet.Range(DetailGridHeaderRow, 4)
					dataSheetHeader.Value(XlRangeValueDataType.xlRangeValueDefault) = "Sheet"
					statusHeader.Value(XlRangeValueDataType.xlRangeValueDefault) = "Status"
					messageHeader.Value(XlRangeValueDataType.xlRangeValueDefault) = "Message"
					Return
				End Using
			End Using
		End Using
	End Sub

	Private Sub Format(ByVal worksheet As IWorksheet)
		worksheet.Range("A:E").Interior.Color = Colors.LightGrey
		' The dark fill runs from column F to wherever End(xlToRight) lands, which is the sheet's
		' last column on a new, empty sheet.
		worksheet.Range(worksheet.Columns(6), worksheet.Columns(6).End(xlDirection.xlToRight)).Interior.Color = Colors.DarkGrey

		With worksheet.Range("A1:E1").Font
			.Size = 18
			.Color = Colors.White
			.Bold = True
		End With
		worksheet.Range("A1:E1").Interior.Color = Colors.NetSuiteBlue

		' Text format stores the counts as text, and together with the left alignment below they
		' line up with the other summary values.
		worksheet.Rows(TotalRow).NumberFormat = "@"
		worksheet.Rows(ErrorCountRow).NumberFormat = "@"
		' Merge(True) merges each row separately. B1:D1 becomes one title cell, and C3:D10 becomes
		' eight C:D pairs, one per summary row.
		worksheet.Range("B1:D1").Merge(True)
		worksheet.Range("C3:D10").Merge(True)
		' Gives the summary block a white box with a thin outline.
		With worksheet.Range("B3:D10")
			.Interior.Color = Colors.White
			.Borders(xlBordersIndex.xlEdgeTop).Weight = xlBorderWeight.xlThin
			.Borders(xlBordersIndex.xlEdgeLeft).Weight = xlBorderWeight.xlThin
			.Borders(xlBordersIndex.xlEdgeRight).Weight = xlBorderWeight.xlThin
			.Borders(xlBordersIndex.xlEdgeBottom).Weight = xlBorderWeight.xlThin
		End With
		worksheet.Rows(TotalRow).HorizontalAlignment = xlHAlign.xlHAlignLeft
		worksheet.Rows(ErrorCountRow).HorizontalAlignment = xlHAlign.xlHAlignLeft

		'Align error hyperlink right
		worksheet.Rows(ErrorHyperlinkRow).HorizontalAlignment = xlHAlign.xlHAlignRight

		worksheet.Rows(DetailGridHeaderRow).Font.Bold = True
		' The hard-coded B13:D13 must match DetailGridHeaderRow.
		worksheet.Range("B13:D13").Interior.Color = Colors.Grey
	End Sub

	''' <summary>
	''' Runs last so AutoFit measures all the written text. A and E become narrow margins, and B and
	''' C get 2 units of padding. D is at least 70 wide: an AutoFit width of 45 becomes 70, while 90
	''' stays 90.
	''' </summary>
	Private Sub ResizeColumns(ByVal worksheet As IWorksheet)
		worksheet.Columns(1).ColumnWidth = 2
		worksheet.Columns(2).AutoFit()
		worksheet.Columns(2).ColumnWidth += 2
		worksheet.Columns(3).AutoFit()
		worksheet.Columns(3).ColumnWidth += 2
		worksheet.Columns(4).AutoFit()
		If worksheet.Columns(4).ColumnWidth < 70 Then worksheet.Columns(4).ColumnWidth = 70
		worksheet.Columns(5).ColumnWidth = 2

	End Sub

	''' <summary>
	''' startingRow moves past each block, so the sheet rows, the optional cancellation row and each
	''' sheet's error rows stack with no gaps.
	''' </summary>
	Private Sub PrintDetailValues(ByVal worksheet As IWorksheet)
		Dim startingRow As Integer = DetailGridStartingRow
		Const column As Integer = 2
		Dim warningRows As List(Of Integer)

		'Occurs in a successful upload
		If _budgetUploadResults.BudgetUploadSheetResults.Count > 0 Then

			warningRows = New List(Of Integer)
			Dim currentSheetIndex As Integer = 0
			' Rows are filled in the order of the dictionary values, and SheetCount sets the row
			' count, so SheetCount must be at least the number of results.
			Dim budgetData(_budgetUploadResults.SheetCount - 1, 2) As String

			For Each budgetUploadSheetResult As BudgetUploadSheetResult In _budgetUploadResults.BudgetUploadSheetResults.Values
				Dim sheetName As String = budgetUploadSheetResult.SheetName
				Dim successCount As Integer = budgetUploadSheetResult.SuccessCount
				Dim budgetCount As Integer = budgetUploadSheetResult.BudgetRecords.Count
				budgetData(currentSheetIndex, 0) = sheetName

				Dim sheetResult As String = "Success"
				If budgetUploadSheetResult.Errors.Count > 0 Then
					' Range.Cells is 1-based, so the third sheet, at index 2, is stored as row 3
					' of the block.
					warningRows.Add(currentSheetIndex + 1) ' +1 Because the first column are the headers.
					sheetResult = "Warning"
				End If

				budgetData(currentSheetIndex, 1) = sheetResult
				budgetData(currentSheetIndex, 2) = String.Format("{0} records uploaded", successCount)

				currentSheetIndex += 1
			Next

			' With 3 sheets starting at row 14, the block is B14:D16, and startingRow becomes 17.
			Using budgetResultDetailRange = worksheet.Application.Range(worksheet.Cells(startingRow, column), worksheet.Cells(startingRow + CInt(_budgetUploadResults.SheetCount - 1), column + 2))
				budgetResultDetailRange.Value(XlRangeValueDataType.xlRangeValueDefault) = budgetData
				startingRow = budgetResultDetailRange.RowLast + 1


				'Range Formatting
				budgetResultDetailRange.Interior.Color = Colors.White
				' Columns and Cells here are relative to the block, so column 2 is C, the Status
				' column: every status turns green, and then warning rows are recoloured.
				budgetResultDetailRange.Columns(column).Cells.Font.Color = Colors.Success
				For Each rowNumber In warningRows
					'This is actually subtracting one.  One is added to rowNumber above so that it increments to the actual row number.
					budgetResultDetailRange.Cells(rowNumber, column).Font.Color = Colors.Warning
				Next
			End Using

		Else 	'Occurs when there is a cancelled or errored upload
			' Writes one row with a blank sheet name, "Warning" and "0 records uploaded" at
			' B14:D14, and startingRow becomes 15.
			Dim budgetData(0, 2) As String
			budgetData(0, 1) = "Warning"
			budgetData(0, 2) = String.Format("{0} records uploaded", 0)

			Using budgetResultDetailRange = worksheet.Application.Range(worksheet.Cells(startingRow, column), worksheet.Cells(startingRow + 0, column + 2))
				budgetResultDetailRange.Value(XlRangeValueDataType.xlRangeValueDefault) = budgetData
				startingRow = budgetResultDetailRange.RowLast + 1

				'Range Formatting
				budgetResultDetailRange.Interior.Color = Colors.White
				budgetResultDetailRange.Columns(column).Cells.Font.Color = Colors.Success
				' Cells(1, 2) is C14, which overrides the green just applied.
				budgetResultDetailRange.Cells(1, column).Font.Color = Colors.Warning
			End Using
		End If

		If _budgetUploadResults.IsCancelled Then
			'Add a row specifying the cancellation
			Dim cancelData() As String = {String.Empty, "Cancelled", "User cancelled the upload"}
			' Uses the same first row, last row, first column, last column form as PrintSummary,
			' so this covers B:D of a single row with a blank sheet cell.
			Using cancelDetailRange = worksheet.Range(startingRow, startingRow, column, column + 2)
				cancelDetailRange.Value(XlRangeValueDataType.xlRangeValueDefault) = cancelData
				cancelDetailRange.Interior.Color = Colors.White
				startingRow = cancelDetailRange.RowLast + 1
			End Using
		End If

		' A second pass lists each sheet's errors below everything else; sheets with no errors add
		' no rows.
		For Each budgetUploadSheetResult As BudgetUploadSheetResult In _budgetUploadResults.BudgetUploadSheetResults.Values
			Dim errorCount As Integer = budgetUploadSheetResult.Errors.Count
			If errorCount > 0 Then
				Dim errorDetail(errorCount - 1, 2) As String

				For i = 0 To errorCount - 1
					Dim budgetUploadError As BudgetUploadError = budgetUploadSheetResult.Errors(i)
					errorDetail(i, 0) = budgetUploadSheetResult.SheetName
					errorDetail(i, 1) = budgetUploadError.Type
					' Gives, for example, " CodeName (Code) - Message", with a leading space.
					errorDetail(i, 2) = String.Format(" {0} ({1}) - {2}", budgetUploadError.CodeName, budgetUploadError.Code, budgetUploadError.Message)
				Next

				' Two errors starting at row 17 fill B17:D18, and startingRow becomes 19.
				Using budgetResultErrorDetailRange = worksheet.Application.Range(worksheet.Cells(startingRow, column), worksheet.Cells(startingRow + errorDetail.GetLength(0) - 1, column + 2))
					budgetResultErrorDetailRange.Value(XlRangeValueDataType.xlRangeValueDefault) = errorDetail
					budgetResultErrorDetailRange.Interior.Color = Colors.White
					' Colours the error type in the block's second column, C, red.
					budgetResultErrorDetailRange.Columns(column).Cells.Font.Color = Colors.[Error]
					startingRow = budgetResultErrorDetailRange.RowLast + 1
				End Using
			End If
		Next

	End Sub

	Private Function InsertWorksheet() As IWorksheet
		' Inserts after the current last worksheet, then looks the sheet up by the name
		' InsertSheet returns rather than the requested one.
		Dim sheetName As String = ExcelSheetManager.InsertSheet(_application.ActiveWorkbook, "Budget Upload Summary", Nothing, _application.ActiveWorkbook.Worksheets.Last(), False)

		Return _application.ActiveWorkbook.Worksheets(sheetName)
	End Function

	''' <summary>
	''' Holds RGB values as Object so they can be assigned directly to Excel's Color properties.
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
