' Extension that reports whether a data row holds no content, checking its table's columns in
' order and stopping at the first filled one.
Imports System.Data
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	Public Module DataRow_IsEmpty
		<Extension()> _
		Public Function IsEmpty(dataRow As DataRow) As Boolean
			Dim toReturn As Boolean = True
			For currentColumn = 0 To dataRow.Table.Columns.Count - 1
				Dim value = dataRow(currentColumn)
				' Only DBNull and empty strings count as blank, so a zero or False still makes the
				' row non-empty.
				If Not (TypeOf value Is DBNull OrElse value.Equals(String.Empty)) Then
					toReturn = False
					Exit For
				End If
			Next
			Return toReturn
		End Function

    End Module
End Namespace
