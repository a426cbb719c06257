' Extension that returns the name of the worksheet or workbook owning an Excel name, or an empty
' string when the parent is anything else.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IName_ParentName

	<System.Runtime.CompilerServices.Extension()>
	Public Function ParentName(target As IName) As String
		Dim pName As String = String.Empty

		Dim parent As Object = target.Parent
		If TypeOf parent Is IWorksheet Then
			pName = CType(parent, IWorksheet).Name
		ElseIf TypeOf parent Is IWorkbook Then
			pName = CType(parent, IWorkbook).Name
		End If
		Return pName
	End Function

End Module
End Namespace
