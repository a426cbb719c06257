' Extensions that work with item positions. They find the zero-based indexes of items matching a
' predicate, or those items keyed by index, and they pick items back out by index. IndexesWhere
' output can be fed to IndexedItems.
Namespace Fenmetia.Insight
Public Module IEnumerable_List

	''' <summary>
	''' Returns the indexes of values which meet the predicate
	''' </summary>
	<Runtime.CompilerServices.Extension()> _
	Public Function IndexesWhere(Of T)(source As IEnumerable(Of T), predicate As Func(Of T, Boolean)) As IEnumerable(Of Integer)
		Dim idx As Integer = 0
		Dim result As New List(Of Integer)
		For Each item In source
			If predicate(item) Then
				result.Add(idx)
			End If
			' The index advances for every item, matched or not, so results are positions in the
			' whole source, e.g. matches at the 2nd and 4th of five items give {1, 3}.
			idx += 1
		Next
		Return result
	End Function

	''' <summary>
	''' Returns the values which meet the predicate, keyed by their index
	''' </summary>
	<Runtime.CompilerServices.Extension()> _
	Public Function ExpressionsWhere(Of T)(source As IEnumerable(Of T), predicate As Func(Of T, Boolean)) As Dictionary(Of Integer, T)
		Dim idx As Integer = 0
		Dim result As New Dictionary(Of Integer, T)
		For Each item In source
			If predicate(item) Then
				result.Add(idx, item)
			End If
			idx += 1
		Next
		Return result
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function IndexedItems(Of T)(source As IEnumerable(Of T), indexes As IEnumerable(Of Integer)) As IList(Of T)
		Dim result As New List(Of T)
		' Items come out in the order the indexes are given, so a repeated index adds its item
		' again.
		For Each idx In indexes
			result.Add(source(idx))
		Next
		Return result
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Function IndexedItems(source As IEnumerable, indexes As IEnumerable(Of Integer)) As IList(Of Object)
		' The non-generic overload casts each element to Object and reuses the generic version.
		Return source.Cast(Of Object).IndexedItems(indexes)
	End Function

End Module
End Namespace
