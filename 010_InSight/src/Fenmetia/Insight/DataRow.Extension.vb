' Compares two data rows on the value at one column index. When either value is missing or is not
' IComparable, the rows count as equal.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="DataRow"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module DataRow_CompareTo
		<Extension()> Public Function CompareTo(ByVal target As DataRow, ByVal otherRow As DataRow, ByVal columnIndex As Integer) As Integer
			Dim item1 = TryCast(target(columnIndex), IComparable)
			Dim item2 = TryCast(otherRow(columnIndex), IComparable)
			' Returning 0 in the other case lets rows with non-comparable cells keep their
			' relative order instead of failing the comparison.
			If item1 IsNot Nothing AndAlso item2 IsNot Nothing Then
				CompareTo = item1.GenericCompareTo(item2)
			Else
				CompareTo = 0
			End If
		End Function
	End Module
End Namespace
