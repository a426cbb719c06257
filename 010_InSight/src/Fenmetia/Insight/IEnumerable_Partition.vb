' Lazily splits a sequence into consecutive lists of size items, yielding a shorter final list for
' any leftover.
Namespace Fenmetia.Insight
Public Module IEnumerable_Partition

	<System.Runtime.CompilerServices.Extension()>
	Public Iterator Function Partition(Of T)(sequence As IEnumerable(Of T), size As Integer) As IEnumerable(Of IEnumerable(Of T))

		Dim batch As New List(Of T)(size)
		For Each item In sequence
			batch.Add(item)
			If batch.Count = size Then
				Yield batch
				' A new list is required because the yielded one now belongs to the caller.
				batch = New List(Of T)(size)
			End If
		Next
		If batch.Count > 0 Then Yield batch
	End Function
End Module
End Namespace
