Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="SortedSet(Of T)"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module SortedSet_GetFirstMissingNumber

		''' <summary>
		''' returns the first available number in the collection that does not appear in the list
		''' </summary>
		<Extension()> Public Function GetFirstMissingNumber(ByVal collection As SortedSet(Of Integer)) As Integer
			GetFirstMissingNumber = 0
			' Counts up from 0 and ignores negatives: {0,1,3} gives 2 and {1,2} gives 0. Stops at
			' Integer.MaxValue when every value is taken.
			Do While collection.Contains(GetFirstMissingNumber) And GetFirstMissingNumber < Integer.MaxValue
				GetFirstMissingNumber = GetFirstMissingNumber + 1
			Loop
		End Function

	End Module
End Namespace
