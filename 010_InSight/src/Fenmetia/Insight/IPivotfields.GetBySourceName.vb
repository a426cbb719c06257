' Finds the first pivot field whose source name equals the given name, and returns Nothing when
' none matches.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IPivotFields_GetBySourceName

		<Extension()> Public Function GetBySourceName(target As IPivotFields, sourceName As String) As IPivotField
			Return target.FirstOrDefault(Function(pf) pf.SourceName = sourceName)
		End Function

	End Module

End Namespace
