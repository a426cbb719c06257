' Holds chart series and label names plus two checks on the current Excel session. MaximumSeries
' picks a series limit from the active workbook's file format and the running Excel version.
' CanInsertChart reports whether protection or shared editing rules out adding a chart.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ChartHelpers

	Private Const _defaultMaximumSeries As Integer = 8
	Private Const _newVersionMaximumSeries As Integer = 32

	Friend Const XAxisName As String = "X Axis Series"
	Friend Const YAxisName As String = "Y Axis Series"
	Friend Const YAxisHighlightName As String = "Y Axis Highlight Series"

	Friend Const InsightLabels As String = "Insight Labels"
	Friend Const InsightErrorBarLabels As String = "Insight Error Bar Labels"

	''' <summary>
	''' The limit is 32 only when the Excel version is above 11 and any active workbook is not in
	''' the 97-2003 format; otherwise it is 8. For example, version 12 with an .xls workbook open
	''' gives 8.
	''' </summary>
	Friend Shared ReadOnly Property MaximumSeries As Integer
		Get
			Dim maxSeries As Integer = _defaultMaximumSeries

			If Configuration.ExcelProviders.Application.ActiveWorkbook IsNot Nothing Then
				If Configuration.ExcelProviders.Application.ActiveWorkbook.FileFormat <> xlFileFormat.xlExcel8 Then 'Not Excel 97-2003
					If ExcelHelpers.GetExcelVersion(Configuration.ExcelProviders.Application) > 11 Then
						maxSeries = _newVersionMaximumSeries
					End If
				End If
			Else
				If ExcelHelpers.GetExcelVersion(Configuration.ExcelProviders.Application) > 11 Then
					maxSeries = _newVersionMaximumSeries
				End If
			End If

			Return maxSeries
		End Get
	End Property

	Public Shared Function CanInsertChart(ByVal workbook As IWorkbook, ByVal worksheet As IWorksheet) As Boolean
		Dim returnValue As Boolean = True

		' Any one of protected structure or windows, protected sheet contents, or multi-user
		' editing makes the result False.
		If (workbook.ProtectStructure Or workbook.ProtectWindows) Then returnValue = False
		If worksheet.ProtectContents Then returnValue = False
		If workbook.MultiUserEditing Then returnValue = False

		Return returnValue
	End Function
End Class
