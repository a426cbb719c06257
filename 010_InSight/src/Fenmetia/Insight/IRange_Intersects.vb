' Decides whether two worksheet ranges overlap. It first compares their row and column bounds and
' worksheet names. If that finds no overlap, it asks a cloned application object for their
' intersection and disposes everything that call creates.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_Intersects

	<Runtime.CompilerServices.Extension()> _
	Public Function Intersects(range As IRange, target As IRange) As Boolean
		If range Is Nothing OrElse target Is Nothing Then
			Return False
		Else

			' A bounds overlap test, e.g. columns 2–5 and 4–8 overlap because 4 <= 5 and 8 >= 2,
			' provided the sheet names also match.
			Dim result = (target.ColumnFirst <= range.ColumnLast AndAlso _
						  target.ColumnLast >= range.ColumnFirst AndAlso _
						  target.RowFirst <= range.RowLast AndAlso _
						  target.RowLast >= range.RowFirst AndAlso _
						  target.Worksheet.Name = range.Worksheet.Name)

			If result = False Then
				Dim app As IApplication = Nothing
				Dim intersect As IEnumerable(Of IRange) = Nothing
				Try
					app = range.Application.Clone
					intersect = app.Intersect(target, range, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					result = intersect IsNot Nothing
				Finally
					If intersect IsNot Nothing Then
						intersect.ForEach(Sub(item As IRange) item.Dispose())
					End If
					If app IsNot Nothing Then app.Dispose()

				End Try
			End If

			Return result
		End If
	End Function

End Module
End Namespace
