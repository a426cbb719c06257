' A range can be selected only when its worksheet's name equals the active sheet's name, compared
' case-sensitively.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_CanSelect

		<Extension()> Public Function CanSelect(ByVal range As IRange) As Boolean

			CanSelect = range.Application.ActiveSheet.Name.Equals(range.Worksheet.Name)

		End Function

	End Module

End Namespace
