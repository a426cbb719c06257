' True when any element of the 2-D array is not Nothing; an empty or all-Nothing array gives
' False.
Namespace Fenmetia.Insight
Public Module ObjectArray_HasValues

	<Runtime.CompilerServices.Extension()> _
	Public Function HasValues(target As Object(,)) As Boolean
		Dim data = target.Cast(Of Object)()
		Return data.Where(Function(item) item IsNot Nothing).Any()
	End Function

End Module
End Namespace
