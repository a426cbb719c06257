Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="DataTable"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module DataTable_RemoveEmptyRows

		''' <summary>
		''' Removes empty rows from a DataTable
		''' </summary>
		<Extension()> Public Sub RemoveEmptyRows(ByVal target As Data.DataTable)

			' Removes from the highest index down so removals do not shift indexes still to be
			' removed.
			For Each rowIndex In target.GetEmptyRowIndexes(Integer.MaxValue).OrderByDescending(Function(item) item)
				target.Rows.RemoveAt(rowIndex)
			Next

		End Sub

	End Module
End Namespace
