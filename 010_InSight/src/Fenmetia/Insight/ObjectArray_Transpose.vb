' Returns a new array with rows and columns swapped.
Namespace Fenmetia.Insight
Public Module ObjectArray_Transpose

	<Runtime.CompilerServices.Extension()> _
	Public Function Transpose(target As Object(,)) As Object(,)

		Dim intMaxRows As Integer = target.GetUpperBound(0)
		Dim intMaxCols As Integer = target.GetUpperBound(1)

		' The result is always zero-based, e.g. a (1 To 3, 1 To 2) source fills (1..2, 1..3) of a
		' (0..2, 0..3) array and leaves index 0 empty.
		Dim intArray(intMaxCols, intMaxRows) As Object

		For r As Integer = target.GetLowerBound(0) To intMaxRows
			For c As Integer = target.GetLowerBound(1) To intMaxCols
				intArray(c, r) = target(r, c)
			Next
		Next

		Return intArray

	End Function

End Module
End Namespace
