' Runs action on each element in enumeration order; an exception stops the remaining elements.
Namespace Fenmetia.Insight
Friend Module IEnumerable_ForEach
	<System.Runtime.CompilerServices.Extension()>
	Public Sub ForEach(Of T)(ByVal target As IEnumerable(Of T), ByVal action As Action(Of T))
		For Each obj As T In target
			action.Invoke(obj)
		Next
	End Sub
End Module
End Namespace
