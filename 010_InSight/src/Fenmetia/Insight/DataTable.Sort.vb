Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="DataTable"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module DataTable_Sort

		''' <summary>
		''' Returns a sorted view of the table
		''' </summary>
		<Extension()> Public Function Sort(ByVal target As Data.DataTable,
																				ByVal columnName As String,
																				Optional ByVal direction As String = "asc") As Data.DataTable
			' Changes the sort of the source table's DefaultView as a side effect; ToTable returns
			' a new sorted copy.
			target.DefaultView.Sort = columnName & " " & direction
			Return target.DefaultView.ToTable()
		End Function

		<Extension()> Public Function Sort(ByVal target As Data.DataTable,
																				ByVal columnNames() As String) As Data.DataTable
			' The names form one DataView sort expression, so each may carry its own direction.
			target.DefaultView.Sort = columnNames.ToCSVString(False, Integer.MaxValue, ",", "Nothing", Nothing)
			Return target.DefaultView.ToTable()
		End Function

	End Module
End Namespace
