' Captures the sheet's AutoFilter as an AutoFilterInfo holding the filter range, an active column
' index and each active criterion under a running 1-based key. Returns Nothing when AutoFilterMode
' is off.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Friend Module IWorksheet_AutoFilter

	<System.Runtime.CompilerServices.Extension()>
	Public Function GetAutoFilter(target As IWorksheet) As AutoFilterInfo

		Dim filterInfo As AutoFilterInfo = Nothing

		With target

			If .AutoFilterMode Then

				Dim filterCount As Integer = .AutoFilter.Filters.Count

				filterInfo = New AutoFilterInfo() With {
					.Range = target.AutoFilter.Range
				}

				' With a single filter column, the keys are fixed at 1 for Criteria1 and 2 for
				' Criteria2.
				If filterCount = 1 Then
					With .AutoFilter.Filters.Item(1)

						If .On Then

							filterInfo.ColumnIndex = 1

							If .Criteria1 IsNot Nothing Then
								filterInfo.FilterColumns.Add(1, New AutoFilterRowInfo() With {
									.Criteria1 = CStr(.Criteria1),
									.Operator = .Operator
								})
							End If

							If .Criteria2 IsNot Nothing Then
								' Criteria2 goes into a second entry's Criteria1 field, with the
								' same Operator.
								filterInfo.FilterColumns.Add(2, New AutoFilterRowInfo() With {
									.Criteria1 = CStr(.Criteria2),
									.Operator = .Operator
								})
							End If

						End If

					End With

				Else

					With .AutoFilter.Filters

						For i As Integer = 1 To filterCount

							With .Item(i)

								If .On Then

									' Each active filter overwrites ColumnIndex, so with filters
									' on columns 2 and 4 it ends as 4.
									filterInfo.ColumnIndex = i

									If .Criteria1 IsNot Nothing Then
										' Keys keep counting across columns. Column 2 with two
										' criteria takes keys 1 and 2, and column 4's criterion
										' takes key 3.
										filterInfo.FilterColumns.Add(filterInfo.FilterColumns.Count + 1, New AutoFilterRowInfo() With {
											.Criteria1 = CStr(.Criteria1),
											.Operator = .Operator
										})
									End If

									If .Criteria2 IsNot Nothing Then
										filterInfo.FilterColumns.Add(filterInfo.FilterColumns.Count + 1, New AutoFilterRowInfo() With {
											.Criteria1 = CStr(.Criteria2),
											.Operator = .Operator
										})
									End If

								End If

							End With

						Next i

					End With

				End If

			End If

		End With

		Return filterInfo

	End Function

End Module
End Namespace
