Namespace Fenmetia.Insight
	<Runtime.CompilerServices.Extension()> Partial Module DataTable_GetEmptyRowIndexes

		''' <summary>
		''' Returns the index of the empty rows.
		''' </summary>
		<Runtime.CompilerServices.Extension()> Public Function GetEmptyRowIndexes(ByVal target As Data.DataTable, ByVal countThreshold As Integer) As IEnumerable(Of Integer)
			' countThreshold is passed on unchanged; RemoveEmptyRows passes Integer.MaxValue.
			Return target.GetEmptyIndexes(countThreshold, 0)
		End Function

	End Module
End Namespace
