' Finds the workbook names that belong to one managed item and returns their ranges, values or
' colours. Chart series, highlight series and colour names are matched by substring against a
' worksheet's names. The destination name is built from UniqueId. User-value names are kept when
' they overlap a target range or that range's dependents. Destination ranges can be passed once
' through getFixedDestinationRange, and FixedDestinationRangeNames records which names have had
' that done.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Text.RegularExpressions
Namespace Fenmetia.Insight
Partial Public Class NameManager


	Implements System.IDisposable


#Region " Semi-Global "

	Public Function GetChartSeriesNames() As List(Of Object)
		Dim result As New List(Of Object)
		For Each nm As IName In GetChartSeriesNamesNames(Me.Worksheet)
			' When the name has no range, its Value is added instead, so the list can hold a mix
			' of ranges and plain values.
			result.Add(If(nm.RefersToRange Is Nothing, CType(nm.Value, Object), nm.RefersToRange))
		Next
		Return result
	End Function

	Private Function NameIsChartHighlightSeriesName(name As IName) As Boolean
		' Contains matches the marker anywhere in the name's text, so it is not limited to a
		' prefix or an exact name.
		Return name.Name.Contains(ChartHighlightSeriesNameName)
	End Function

	Public Function GetChartHighlightSeriesNamesNames(worksheet As IWorksheet) As IList(Of IName)
		Dim result As New List(Of IName)
		For Each name As IName In worksheet.Names
			If NameIsChartHighlightSeriesName(name) Then
				result.Add(name)
			End If
		Next
		Return result
	End Function

	Public Function GetChartHighlightSeriesNames() As List(Of Object)
		Dim result As New List(Of Object)
		For Each nm As IName In GetChartHighlightSeriesNamesNames(Me.Worksheet)
			result.Add(If(nm.RefersToRange Is Nothing, CType(nm.Value, Object), nm.RefersToRange))
		Next
		Return result
	End Function

	Public Function GetChartSeriesColours() As List(Of Integer)
		Dim result As New List(Of Integer)
		For Each name As IName In GetChartSeriesColoursNames(Me.Worksheet)
			' Value holds a formula text, and Evaluate computes it. The Object result is converted
			' implicitly to Integer when it is added, so the formula must give a number.
			Dim value As Object = Application.Evaluate(name.Value)
			result.Add(value)
		Next
		Return result
	End Function

	Private Function GetChartSeriesColoursNames(worksheet As IWorksheet) As IList(Of IName)
		Dim result As New List(Of IName)
		For Each name As IName In worksheet.Names
			If NameIsChartSeriesColour(name) Then
				result.Add(name)
			End If
		Next
		Return result
	End Function

	Private Function NameIsChartSeriesColour(name As IName) As Boolean
		Return name.Name.Contains(ChartSeriesColourName)
	End Function

	Public Function GetChartHighlightColours() As List(Of Integer)
		Dim result As New List(Of Integer)
		For Each name As IName In GetChartHighlightColoursNames(Me.Worksheet)
			Dim value As Object
			' This follows the same evaluate-then-convert path as the series colours, over the
			' names that carry the highlight colour marker.
			value = Application.Evaluate(name.Value)
			result.Add(value)
		Next
		Return result
	End Function

	Private Function GetChartHighlightColoursNames(worksheet As IWorksheet) As IList(Of IName)
		Dim result As New List(Of IName)
		For Each name As IName In worksheet.Names
			If NameIsChartHighlightColour(name) Then
				result.Add(name)
			End If
		Next
		Return result
	End Function

	Private Function NameIsChartHighlightColour(name As IName) As Boolean
		Return name.Name.Contains(ChartHighlightColourName)
	End Function

	Public Function GetDestinationName() As IName
		' The instance overload looks only on Me.Worksheet, using the name text derived from this
		' manager's UniqueId.
		Dim nm As String = DestinationRangeName(Me.UniqueId)
		Return Worksheet.Names(nm)
	End Function

	Public Shared Function GetDestinationName(worksheet As IWorksheet, uniqueId As String) As IName
		Dim nm As String = DestinationRangeName(uniqueId)
		Return worksheet.Names(nm)
	End Function

	Public Shared Function GetDestinationName(uniqueId As String, application As IApplication) As IName
		' A temporary manager resolves the worksheet and name for the id, and the instance lookup
		' is then reused.
		Dim manager As New NameManager(uniqueId, application)
		Return manager.GetDestinationName
	End Function

	Public Shared Function GetDestinationName(target As IRange) As IName
		' The first destination name whose range overlaps the target wins, in enumeration order.
		' Names without a range are skipped.
		For Each name As IName In GetDestinationNames(target.Worksheet)
			If Not name.RefersToRange Is Nothing Then
				If target.Intersects(name.RefersToRange) Then
					Return name
				End If
			End If
		Next
		Return Nothing
	End Function

	Public Shared Function GetDestinationNames(target As IRange) As IList(Of IName)
		Dim result As New List(Of IName)
		' This collects every overlapping destination name instead of stopping at the first one.
		For Each name As IName In GetDestinationNames(target.Worksheet)
			If target.Intersects(name.RefersToRange) Then
				result.Add(name)
			End If
		Next
		Return result
	End Function

	Public Shared Function GetDestinationNames(worksheet As IWorksheet) As IList(Of IName)
		Return GetDestinationNames(worksheet.Names)
	End Function

	Public Shared Function GetDestinationNames(names As INames) As IList(Of IName)
		Dim result As New List(Of IName)
		' Candidates come from IEnumerable_Names.GetEnumerable with XDIFPrefix and MaxXDIFName.
		' NameIsDestinationRange then keeps only destination names.
		For Each name As IName In IEnumerable_Names.GetEnumerable(names, XDIFPrefix, MaxXDIFName)
			If NameIsDestinationRange(name) Then
				result.Add(name)
			End If
		Next
		Return result
	End Function

	Public Shared Function GetDependantUserValuesForAllWorksheets(target As IRange) As IList(Of IName)
		Dim result As New List(Of IName)
		Dim application As IApplication = target.Application
		' Only visible sheets of the application's active workbook are scanned, whichever workbook
		' the target belongs to.
		For Each worksheet As IWorksheet In From item In application.ActiveWorkbook.Worksheets
							  Where item.Visible = XlSheetVisibility.xlSheetVisible
			Dim intersect As IRange

			For Each name As IName In GetUserValueNames(worksheet)
				If Not name.RefersToRange Is Nothing Then
					' The value is reset for each name so a previous name's hit cannot carry over.
					intersect = Nothing
					intersect = application.Intersect(target,
													  name.RefersToRange)
					' A direct overlap is tried first. Failing that, an overlap with the target's
					' dependents also counts, so a user value fed by the target through formulas
					' is included.
					If intersect Is Nothing Then
						If Not target.Dependents Is Nothing Then
							intersect = application.Intersect(target.Dependents,
															 name.RefersToRange)
						End If
					End If
					If Not intersect Is Nothing Then
						result.Add(name)
					End If
				End If
			Next
		Next
		Return result
	End Function

	Public Shared Function GetDependantUserValues(target As IRange) As IList(Of IName)
		' A Nothing target skips the scan and returns an empty list.
		Dim application As IApplication = If(target Is Nothing, Nothing, target.Application)
		Dim result As New List(Of IName)
		Dim intersect As IRange

		If Not target Is Nothing Then
			' Unlike the all-worksheets version, only the target's own sheet is searched.
			For Each name As IName In GetUserValueNames(target.Worksheet)
				If Not name.RefersToRange Is Nothing Then
					intersect = Nothing
					intersect = application.Intersect(target, name.RefersToRange)
					If intersect Is Nothing Then
						If Not target.Dependents Is Nothing Then
							intersect = application.Intersect(target.Dependents, name.RefersToRange)
						End If
					End If
					If Not intersect Is Nothing Then
						result.Add(name)
					End If
				End If
			Next
		End If
		Return result
	End Function

	Public Shared Function GetWorkbookDependantUserValues(target As IRange) As IList(Of IName)
		Dim application As IApplication = If(target Is Nothing, Nothing, target.Application)
		Dim result As New List(Of IName)
		Dim dependents As IRange
		Dim intersect As IRange
		If Not target Is Nothing Then
			' Dependents are read once and reused for every worksheet and name in the loops below.
			dependents = target.Dependents
			' A sheet is skipped only when its name contains XDIFPrefix and it is very hidden. A
			' visible prefixed sheet, or a very hidden sheet without the prefix, is still scanned.
			For Each worksheet As IWorksheet In From item In target.Worksheet.Parent.Worksheets
								  Where Not item.Name.Contains(XDIFPrefix) OrElse item.Visible <> XlSheetVisibility.xlSheetVeryHidden
				For Each name As IName In GetUserValueNames(worksheet)
					Dim range As IRange = name.RefersToRange
					If Not range Is Nothing Then
						intersect = Nothing
						intersect = application.Intersect(target,
														  range)
						If intersect Is Nothing Then
							If Not dependents Is Nothing Then
								intersect = application.Intersect(dependents,
																 range)
							End If
						End If
						If Not intersect Is Nothing Then
							result.Add(name)
						End If
					End If
				Next
			Next
		End If
		Return result
	End Function

	Public Function GetDestinationRange() As IRange
		' The default applies the destination fix on first access.
		Return GetDestinationRange(True)
	End Function

	''' <summary>
	''' The A1 address of the destination range, or #REF! when it no longer resolves.
	''' </summary>
	Public Function GetDestinationAddress() As String
		Dim destination As IRange = GetDestinationRange()
		' When no range resolves, BADREF is returned instead of an address.
		If destination Is Nothing Then Return BADREF
		Return destination.Address(True, True, xlReferenceStyle.xlA1)
	End Function

	Public Function GetDestinationRange(fixIfRequired As Boolean) As IRange
		If Worksheet Is Nothing Then
			Return Nothing
		Else
			Dim nm As IName = Worksheet.Names(DestinationRangeName(UniqueId))
			If Not nm Is Nothing Then
				' A RefersTo matching xlErrorRegex yields Nothing without ever reading
				' RefersToRange.
				If Not Regex.IsMatch(nm.RefersTo, xlErrorRegex) Then
					Dim ref As Object = nm.RefersToRange
					If TypeOf ref Is IRange Then
						If fixIfRequired Then
							' The fix runs once per name while it is absent from
							' FixedDestinationRangeNames. The first call returns the fixed range,
							' and later calls return RefersToRange as stored. The name itself is
							' not rewritten here.
							If Not FixedDestinationRangeNames.Contains(nm.Name) Then
								ref = getFixedDestinationRange(ref, SourceObject)
								FixedDestinationRangeNames.Add(nm.Name)
							End If
						End If
						Return ref
					End If
				End If
			End If
		End If
		Return Nothing
	End Function

	Public Function GetDestinationRange(selectedItems As SelectItemCollection) As IRange
		If Worksheet Is Nothing Then
			Return Nothing
		Else
			Dim nm As IName = Worksheet.Names(DestinationRangeName(UniqueId))
			If Not nm Is Nothing Then
				If Not Regex.IsMatch(nm.RefersTo, xlErrorRegex) Then
					Dim ref As Object = nm.RefersToRange
					If TypeOf ref Is IRange Then
						' This overload always applies the fix when the name is not yet recorded,
						' and passes selectedItems along to getFixedDestinationRange.
						If Not FixedDestinationRangeNames.Contains(nm.Name) Then
							ref = getFixedDestinationRange(ref, SourceObject, selectedItems)
							FixedDestinationRangeNames.Add(nm.Name)
						End If
						Return ref
					End If
				End If
			End If
		End If
		Return Nothing
	End Function

	Public Sub FixDestinationRangeName(name As IName)
		If Not name.RefersToRange Is Nothing Then
			Dim fixedRange As IRange = getFixedDestinationRange(name.RefersToRange, SourceObject)
			' The absolute A1 addresses are compared, and the name is re-added only when the fixed
			' range differs. The value written is fixedRange passed through
			' getFixedDestinationRange a second time.
			If fixedRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing) <> name.RefersToRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing) Then
				Worksheet.Names.Add(name.Name,
									getFixedDestinationRange(fixedRange, SourceObject),
									name.Visible)
			End If
			' The name is recorded whether or not it was rewritten, so GetDestinationRange will
			' not fix it again.
			FixedDestinationRangeNames.Add(name.Name)
		End If
	End Sub

#End Region

End Class
End Namespace
