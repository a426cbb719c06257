' Returns True at the first table on the range's worksheet that overlaps the range, and False if
' none does.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_IntersectTable

	<System.Runtime.CompilerServices.Extension()>
	Public Function IntersectsTable(range As IRange) As Boolean

		For Each listObj In range.Worksheet.ListObjects
			If Intersects(range, listObj.Range) Then Return True
		Next

		Return False
	End Function

End Module
End Namespace
