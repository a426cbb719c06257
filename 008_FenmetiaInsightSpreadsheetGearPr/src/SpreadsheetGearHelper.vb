' Translates an Excel-style file format value into the matching SpreadsheetGear FileFormat,
' folding several variants of each file type into one.
Imports SpreadsheetGear
Imports Fenmetia.Insight.Interfaces.Excel

Friend Class SpreadsheetGearHelper

#Region " Private Methods "

	Friend Shared Function GetSpreadsheetGearFileFormat(ByVal xlFileFormat As xlFileFormat) As FileFormat

		Select Case xlFileFormat

			Case xlFileFormat.xlCSV, xlFileFormat.xlCSVMSDOS, _
					 xlFileFormat.xlCSVWindows
				Return FileFormat.CSV

			' Every plain-text variant, whatever its platform, maps to Unicode text.
			Case xlFileFormat.xlCurrentPlatformText, xlFileFormat.xlTextPrinter, xlFileFormat.xlTextWindows, xlFileFormat.xlTextMSDOS, xlFileFormat.xlUnicodeText
				Return FileFormat.UnicodeText

			Case xlFileFormat.xlExcel8, _
					 xlFileFormat.xlExcel9795
				Return FileFormat.Excel8

			Case xlFileFormat.xlXMLSpreadsheet, xlFileFormat.xlExcel12, xlFileFormat.xlOpenXMLWorkbook
				Return FileFormat.OpenXMLWorkbook

			Case xlFileFormat.xlOpenXMLWorkbookMacroEnabled
				Return FileFormat.OpenXMLWorkbookMacroEnabled

			Case Else
				' Formats with no counterpart here are rejected rather than defaulted.
				Throw New NotSupportedException()

		End Select

	End Function

#End Region

End Class
