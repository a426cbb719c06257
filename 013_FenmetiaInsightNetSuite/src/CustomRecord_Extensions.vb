' Removes a custom field, matched by script id, from a custom record's field array and adds that
' id once to the record's null field list.
Imports System.Runtime.CompilerServices

Public Module CustomRecord_Extensions
	<Extension()>
	Public Sub RemoveCustomFieldByScriptId(ByVal target As WebServices.CustomRecord, ByVal scriptId As String)
		'Get current List of Values
		If target.customFieldList Is Nothing Then Return
		Dim currentList = target.customFieldList.ToList()
		' SingleOrDefault throws if two fields share the script id; when nothing matches, both
		' lists stay unchanged.
		Dim field = currentList.SingleOrDefault(Function(f) f.scriptId = scriptId)
		If field IsNot Nothing Then
			currentList.Remove(field)
			target.customFieldList = currentList.ToArray() 'set field list as array of remaining fields

			Dim hasNull = If(target.nullFieldList Is Nothing, New List(Of String)(), target.nullFieldList.ToList())
			If Not hasNull.Contains(scriptId) Then
				hasNull.Add(scriptId)
				target.nullFieldList = hasNull.ToArray()
			End If
		End If
	End Sub
End Module
