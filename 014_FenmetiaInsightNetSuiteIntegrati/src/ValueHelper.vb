Imports Fenmetia.Insight.Configuration

Public Class ValueHelper

	Public Shared Function FormatValue(type As Type, value As Object) As String

		Dim content = ""

		' If the active sheet cannot be reached over COM, the empty string is returned instead
		' of an error.
		Try

			' Apply formatting
			' This is duplicated from IRange.set_Value - But we are working with the 
			' Base data type here and not via a range of values from Excel
			' - Ensure we get the same value

			Dim ct As New ExcelUserValueConverter(ExcelProviders.Application.ActiveSheet)

			Dim dataType = DataTypeConvertor.GetDataTypeFromType(type)

			content = ct.FormatForInput(CStr(value), dataType)

		Catch ex As System.Runtime.InteropServices.COMException

		End Try

		Return content

	End Function

End Class
