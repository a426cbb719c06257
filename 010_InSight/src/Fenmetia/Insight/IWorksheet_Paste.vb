' Pastes into a worksheet, retrying up to 10 times with a 10 ms pause after each failure, and
' rethrows the last error if every attempt fails.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend Module IWorksheet_Paste

	<Runtime.CompilerServices.Extension()>
	Public Sub PasteX(target As IWorksheet)

		Dim lastException As Exception = Nothing
		For i As Integer = 1 To 10
			Try
				target.Paste(Nothing, False)
				lastException = Nothing
				Exit For
			Catch ex As Exception
				lastException = ex
				Threading.Thread.Sleep(10)
			End Try
		Next

		If lastException IsNot Nothing Then
			Throw lastException
		End If

	End Sub

End Module
End Namespace
