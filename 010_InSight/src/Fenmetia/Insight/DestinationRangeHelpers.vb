' Finds and tests the Excel defined names that mark destination ranges: worksheet-level names
' whose text contains "!xdif" and ends with "DestinationRange". Questions about one range go
' through NameManager.GetDestinationName, and IsInDestinationRange, IsDestinationRange and
' IsNextToDestinationRange all build on that lookup. Sheet-wide queries filter the worksheet's
' Names and keep those whose referred cells intersect a given range, either listing or counting
' them. The constants hold the prefix, suffixes and setting names, and the class keeps no other
' state.
Namespace Fenmetia.Insight

    Public Class DestinationRangeHelpers

#Region "Constants"


        Protected Const _namesAreVisible As Boolean = True

        Public Const XDIFPrefix As String = "xdif"

        Public Const ObjectTypeSuffix As String = "ObjectType"
        Protected Const _destinationRangeSuffix As String = "DestinationRange"
        Protected Const _sourceObjectSuffix As String = "SourceObject"

        ''' <summary>
        ''' Format strings that take a two-digit index, so index 3 gives "UserValue03" and
        ''' "ResolvedUserValue03".
        ''' </summary>
        Protected Const _userValuesSuffix As String = "UserValue{0:00}"
        Protected Const _resolvedUserValuesSuffix As String = "ResolvedUserValue{0:00}"

        Protected Const _resultValuesSuffix As String = "ResultValues"

        Protected Const _refreshOnWorkbookSuffix As String = "RefreshOnWorkbook"
        Protected Const _refreshOnSourceParamSuffix As String = "RefreshOnSourceParam"
        Protected Const _showColumnHeadersSuffix As String = "ShowColumnHeaders"
        Protected Const _isDrilldownSuffix As String = "IsDrillDown"

        Protected Const _validationListSuffix As String = "ValidationList"
        Protected Const _validationListNoSuffix As String = "validationListNo"

        ' Destination Range Settings Names
        Protected Const _activateOnOpen As String = "ActivateOnOpen"
        Protected Const _refreshOnOpen As String = "RefreshOnOpen"
        Protected Const _refreshWorkbookMode As String = "RefreshWorkbookMode"
        Protected Const _refreshCellsMode As String = "RefreshCellsMode"
        Protected Const _refreshWorkbookStaleDataTime As String = "RefreshWorkbookStaleDataTime"
        Protected Const _refreshWorkbookStaleDataTimeUnits As String = "RefreshWorkbookStaleDataTimeUnits"
        Protected Const _refreshWorkbookPrompt As String = "RefreshWorkbookPrompt"
        Protected Const _refreshCellsStaleDataTime As String = "RefreshCellsStaleDataTime"
        Protected Const _refreshCellsStaleDataTimeUnits As String = "RefreshCellsStaleDataTimeUnits"
        ' Budget Range  setting names
        Protected Const _nominalRangeName As String = "xdif_BudRangeNominal"
        Protected Const _accountRangeName As String = "xdif_BudRangeAccount"
        Protected Const _nomAccountSettingName As String = "xdif_BudRangeNomAcc"
        Protected Const _periodRangeName As String = "xdif_BudRangePeriod"
        Protected Const _budgetRangeName As String = "xdif_BudRangeBudget"
        Protected Const _nomLengthName As String = "xdif_BudRangeNomLength"
        Protected Const _accLengthName As String = "xdif_BudRangeAccLength"
#End Region


        ''' <summary>
        ''' Probes the cells to the right, left, above and below, in that order, and stops at the
        ''' first one inside a destination range. The given range itself is not tested.
        ''' </summary>
        Public Shared Function IsNextToDestinationRange(range As Interfaces.Excel.IRange) As Boolean

            Dim r As Boolean = False
            For d As Integer = 1 To 4
                ' Each case below reassigns n, so the starting value is never tested.
                Dim n As Interfaces.Excel.IRange = range
                Try
                    Select Case d
                        Case 1
                            n = range.Offset(0, 1)
                        Case 2
                            n = range.Offset(0, -1)
                        Case 3
                            n = range.Offset(-1, 0)
                        Case 4
                            n = range.Offset(1, 0)
                    End Select
                    If IsInDestinationRange(n) Then
                        r = True
                        Exit For
                    End If

                Catch ex As Exception
                End Try
            Next d

            Return r

        End Function

        ''' <summary>
        ''' Returns True only when the found name refers to exactly this range. For a name over
        ''' B2:D5 and a range of B2, the addresses "'Sheet1'!$B$2:$D$5" and "'Sheet1'!$B$2" differ,
        ''' so the result is False.
        ''' </summary>
        Public Shared Function IsDestinationRange(range As Interfaces.Excel.IRange) As Boolean

            Dim r As Boolean = False
            Dim n As Interfaces.Excel.IName = GetDestinationRangeName(range)
            If n Is Nothing Then
                Return r
            End If
            ' Address is built as absolute A1 with no external part, so the quoted sheet name is
            ' added here. That lets equal addresses on different sheets still differ.
            Dim nAddress As String = "'" & n.RefersToRange.Worksheet.Name & "'" & "!" & n.RefersToRange.Address(True, True, Interfaces.Excel.xlReferenceStyle.xlA1, False)
            Dim rAddress As String = "'" & range.Worksheet.Name & "'" & "!" & range.Address(True, True, Interfaces.Excel.xlReferenceStyle.xlA1, False)

            If nAddress = rAddress Then
                r = True
            End If
            Return r

        End Function

        Public Shared Function IsInDestinationRange(range As Interfaces.Excel.IRange) As Boolean

            Return GetDestinationRangeName(range) IsNot Nothing

        End Function

        Public Shared Function GetDestinationRangeName(range As Interfaces.Excel.IRange) As Interfaces.Excel.IName

            Return NameManager.GetDestinationName(range)

        End Function

        Public Shared Function GetDestinationRangeNames(worksheet As Interfaces.Excel.IWorksheet) As IEnumerable(Of Interfaces.Excel.IName)

            ' A worksheet-scoped name reads like "'Sheet1'!xdif_...DestinationRange", so "!xdif"
            ' picks out sheet-level names that carry the prefix.
            Return CType(worksheet.Names, IEnumerable(Of Interfaces.Excel.IName)).Where(Function(item) item.Name.Contains("!xdif") AndAlso item.Name.EndsWith(_destinationRangeSuffix))

        End Function

        ''' <summary>
        ''' Returns every destination name on the range's sheet whose cells overlap the range, not
        ''' only the one that NameManager would pick. The list is empty when none overlap.
        ''' </summary>
        Public Shared Function GetDestinationRangeNames(ByVal range As Interfaces.Excel.IRange) As IEnumerable(Of Interfaces.Excel.IName)

            Dim result As New List(Of Interfaces.Excel.IName)

            Dim application As Interfaces.Excel.IApplication = range.Application

            For Each name As Interfaces.Excel.IName In GetDestinationRangeNames(range.Worksheet)
                ' Names with no cell reference are skipped before Intersect, which gives Nothing
                ' when the two areas share no cell.
                If name.RefersToRange IsNot Nothing AndAlso application.Intersect(range, name.RefersToRange) IsNot Nothing Then
                    result.Add(name)
                End If
            Next

            Return result

        End Function

        ''' <summary>
        ''' Uses the same filter as GetDestinationRangeNames but only counts the matches. The result
        ''' is 0 when nothing overlaps, so keep the two loops in step when you change either one.
        ''' </summary>
        Public Shared Function DestinationRangeCount(ByVal range As Interfaces.Excel.IRange) As Integer

            Dim result As Integer = 0

            Dim application As Interfaces.Excel.IApplication = range.Application

            For Each name As Interfaces.Excel.IName In GetDestinationRangeNames(range.Worksheet)
                If name.RefersToRange IsNot Nothing AndAlso application.Intersect(range, name.RefersToRange) IsNot Nothing Then
                    result += 1
                End If
            Next

            Return result

        End Function

    End Class

End Namespace
