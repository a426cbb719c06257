Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Extension module for IRange to create a string from the <see cref="Microsoft.Office.Interop.Excel.Formula2">Formula2</see> property.
''' </summary>
''' <remarks>
''' For arrays, the first element is returned.
''' </remarks>
Public Module IRange_FormulasString

	''' <summary>
	'''  Gets the formula as string.
	''' </summary>
	''' <param name="range">The range.</param>
	''' <returns></returns>
	<Runtime.CompilerServices.Extension()>
	Public Function FormulaString(range As IRange) As String

		Dim value As Object = range.Formula2

		' Formula2 may come back as an array, which is an ICollection, or as a single value.
		Dim coll = TryCast(value, ICollection)
		If coll Is Nothing Then
			Return TryCast(value, String)

		Else
			' Cast walks the array in row-major order, so element 0 is the top-left cell; a
			' non-string or empty collection gives Nothing.
			Return TryCast(coll.Cast(Of Object)().ElementAtOrDefault(0), String)

		End If

	End Function

End Module
End Namespace
