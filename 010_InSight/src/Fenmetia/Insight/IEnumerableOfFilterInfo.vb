' True when no filter in the sequence has a Criteria1 value; an empty sequence also gives True.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module IEnumerableOfFilterInfo

	<Runtime.CompilerServices.Extension()> _
	Friend Function AllCriteriaEmpty(source As IEnumerable(Of FilterInfo)) As Boolean
		Return Not source.Any(Function(f) f.Criteria1 IsNot Nothing)
	End Function

End Module
End Namespace
