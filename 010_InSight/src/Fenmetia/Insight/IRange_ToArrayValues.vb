Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_ToArrayValues

	''' <summary>
	''' Gets the values from a cell range.
	''' </summary>
	<Runtime.CompilerServices.Extension()> _
	Public Function ToArrayValues(range As IRange) As Object(,)
		Return range.ToArrayValues(False)
	End Function

	''' <summary>
	''' Gets the values from a cell range.
	''' </summary>
	''' <param name="onlyUsedRange">
	''' A value indicating if the data returned should be smaller than the range passed in, only returning the used data.
	''' </param>
	''' <remarks>
	''' This function is more complex than just using range.Value2.
	''' Newly added columns by the user can have no value assigned to them, but still count within the used range.
	''' Or, if your source file has just one value in cell A1, if you pull that range, the VSTO-layer will not give it to you as a 1-length array, which needs handling.
	''' We take the hassle out of that here, without the need for the client having to use a data set.
	''' </remarks>
	<Runtime.CompilerServices.Extension()> _
	Public Function ToArrayValues(range As IRange, onlyUsedRange As Boolean) As Object(,)

		' The default is a 1-by-0 array, returned when there is no range to read.
		Dim result(0, -1) As Object

		Dim intersectRange As IRange = Nothing
		If onlyUsedRange Then
			' A Nothing result, as when no cells overlap the used range, keeps the empty default.
			intersectRange = range.Application.Intersect(range, range.Worksheet.UsedRange, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Else
			If range IsNot Nothing Then
				' The Dispose at the end acts on intersectRange, so it must not be the caller's
				' own range object.
				intersectRange = range.Clone
			End If
		End If

		If intersectRange IsNot Nothing Then
			Dim value As Object = intersectRange.Value2
			' Value2 of a single cell is a scalar, so it is wrapped as a 1x1 array and the return
			' is always 2-D and zero-based.
			If TypeOf value Is Object(,) Then
				result = CType(value, Object(,)).ToZeroBasedArray
			Else
				result = {{value}}

			End If
			intersectRange.Dispose()
		End If

		Return result

	End Function

End Module
End Namespace
