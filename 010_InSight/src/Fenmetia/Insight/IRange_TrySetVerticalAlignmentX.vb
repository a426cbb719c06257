Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_TrySetVerticalAlignmentX

	''' <summary>
	''' Attempts to set the vertical alignment of the range, raising exceptions only when the worksheet is not protected.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function TrySetVerticalAlignmentX(range As IRange, column As IDBColumn) As Boolean
		' On a protected sheet a failed set is swallowed and False returned; on an unprotected
		' sheet the failure is thrown.
		Return TrySetVerticalAlignmentX(range, column, Not range.Worksheet.ProtectContents)
	End Function

	''' <summary>
	''' Attempts to set the vertical alignment of the range.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function TrySetVerticalAlignmentX(range As IRange, column As IDBColumn, throwExceptions As Boolean) As Boolean
		' Bottom is the value used when the column asks for the default alignment, matching the
		' Excel cell default.
		Dim align As xlVAlign = xlVAlign.xlVAlignBottom

		If column.VerticalAlign <> VerticalAlign.Default Then
			align = DataObject.GetXLVerticalAlignment(column.VerticalAlign)
		End If

		Return TrySetVerticalAlignmentX(range, align, throwExceptions)
	End Function

	''' <summary>
	''' Attempts to set the vertical alignment of the range, raising exceptions only when the worksheet is not protected.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function TrySetVerticalAlignmentX(range As IRange, align As xlVAlign) As Boolean
		Return TrySetVerticalAlignmentX(range, align, Not range.Worksheet.ProtectContents)
	End Function

	''' <summary>
	''' Attempts to set the vertical alignment of the range.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function TrySetVerticalAlignmentX(range As IRange, align As xlVAlign, throwExceptions As Boolean) As Boolean
		Try
			range.VerticalAlignment = align
			Return True
		Catch
			' When the exception is swallowed the function falls through and returns the Boolean
			' default, False.
			If throwExceptions = True Then Throw
		End Try
	End Function

End Module
End Namespace
