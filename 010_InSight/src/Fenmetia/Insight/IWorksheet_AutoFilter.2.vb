Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports ADODB
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IWorksheet_AutoFilter
        ''' <summary>
        ''' Returns an <see cref="AutoFilterInfo" /> object that describes the AutoFilter ranges and filters for a worksheet.
        ''' </summary>
        ''' <param name="worksheet">The <see cref="IWorksheet" /> to get the information from.</param>
        ''' <returns>An <see cref="AutoFilterInfo" /> object if there is an AutoFilter with active filters, <c>Nothing</c> if not.</returns>
        <Extension>
        Function GetAutoFilter(worksheet As IWorksheet) As AutoFilterInfo

            ' Nothing is returned when the sheet has no AutoFilter or none of its columns is
            ' filtered.
            If Not worksheet.AutoFilterMode Then
                GetAutoFilter = Nothing
            Else

                Dim FilterNumber As Integer = 1
                Dim Filters As New List(Of FilterInfo)()
                For Each currentFilter In worksheet.AutoFilter.Filters
                    If currentFilter.On Then
                        Filters.Add(New FilterInfo(FilterNumber, currentFilter.Criteria1, currentFilter.Criteria2, currentFilter.Operator, currentFilter.On))
                    End If
                    ' Counted for every column, filtered or not, so it stays the 1-based field
                    ' index AutoFilter expects.
                    FilterNumber += 1
                Next

                Dim toReturn As AutoFilterInfo = Nothing

                If Filters.Count > 0 Then
                    ' The external address includes workbook and sheet names, so Application.Range
                    ' can resolve it later from any active sheet.
                    toReturn = New AutoFilterInfo(worksheet.AutoFilter.Range.Address(True, True, xlReferenceStyle.xlA1, True), Filters)
                End If

                GetAutoFilter = toReturn
            End If
        End Function

        ''' <summary>
        ''' Enables an AutoFilter on a worksheet, based upon a previously returned <paramref name="autoInfo"/>.
        ''' </summary>
        ''' <param name="worksheet">The <see cref="IWorksheet"/> to enable the <see cref="AutoFilter"/> on.</param>
        ''' <param name="autoInfo">The <see cref="AutoFilterInfo"/> to use to enable the <see cref="AutoFilter"/>.</param>
        ''' <remarks>
        ''' <note type="implements">
        ''' If there are no filters on the autofilter range, the AutoFilter will be enabled, but Excel will just
        ''' show all rows in the Autofilter range.
        ''' </note>
        ''' </remarks>
        <Extension()>
        Public Sub EnableAutoFilter(worksheet As IWorksheet, autoInfo As AutoFilterInfo)

            ' Nothing happens unless the sheet has an AutoFilter and saved info is given.
            If worksheet.AutoFilter IsNot Nothing AndAlso autoInfo IsNot Nothing Then
                Dim filterRange As String = autoInfo.Range

                For Each currentFilter In autoInfo.Filters
                    If currentFilter.[On] Then
                        Try
                            ' Each saved column is reapplied separately; a COMException for one
                            ' criterion is ignored so the rest are still applied.
                            worksheet.Application.Range(filterRange).AutoFilter(currentFilter.Field, currentFilter.Criteria1, currentFilter.[Operator], currentFilter.Criteria2, True)
                        Catch ex As COMException
                        End Try
                    End If
                Next
            End If

        End Sub

    End Module
End Namespace
