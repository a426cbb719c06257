' Helpers over sequences of ranges. They flatten the ranges into single cells, merge them into one
' range through the application's Union, or sum their counts. Each helper throws
' ArgumentNullException on a Nothing sequence, and empty sequences give an empty list, Nothing or
' 0.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module IEnumerable_OfIRange

		''' <summary>
		''' Converts a list of the <see cref="IRange">ranges</see> to a list of <see cref="IRange">cells</see>
		''' </summary>
		<Extension()>
		Public Function ToCellList(target As IEnumerable(Of IRange)) As IList(Of IRange)
			If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))

			Dim resultList As New List(Of IRange)()

			For Each rng As IRange In target
				For Each c As IRange In rng.Cells
					resultList.Add(c)
				Next
			Next

			Return resultList
		End Function

		<Extension()> Public Function Combine(ranges As IEnumerable(Of IRange)) As IRange
			If ranges Is Nothing Then
				Throw New ArgumentNullException(NameOf(ranges))
			End If

			Combine = Nothing
			' Count enumerates the whole sequence, and the loop below enumerates it again.
			If ranges.Count > 0 Then
				Dim app As IApplication = ranges.First().Application
				For Each r As IRange In ranges
					If Combine IsNot Nothing Then
						Combine = app.Union(Combine, r)
					Else
						' The first range is resolved afresh by the application from its external
						' A1 address. That address carries the sheet, so the union starts from a
						' range the application built.
						Combine = app.Range(r.Address(ReferenceStyle:=xlReferenceStyle.xlA1,
																					External:=True))
					End If
				Next
			End If
		End Function

		<Extension()> Public Function TotalCellCount(target As IEnumerable(Of IRange)) As Integer
			If target Is Nothing Then
				Throw New ArgumentNullException(NameOf(target))
			End If

			For Each r As IRange In target
				' The function result starts at 0, so an empty sequence returns 0.
				TotalCellCount = TotalCellCount + r.Count
			Next

		End Function

	End Module
End Namespace
