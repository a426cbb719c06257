Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module IRange_AllDependents

    ''' <summary>
    ''' Gets all dependent cells, avoiding issues with overflow around the edges of the worksheet.
    ''' </summary>
    ''' <remarks></remarks>
    <Extension>
    Public Function AllDependentsX(ByVal range As IRange) As IList(Of IRange)
        ' Combines the direct Dependents with the cells reached by following arrows. The list can
        ' hold duplicates.
        Dim stateManager As New ExcelStateManager()

        'Switch to manual calculation while following the dependents
        Dim manualCalc As Boolean = False
        ' Switches to manual only when not already manual, and restores only in that case.
        If Not ExcelStateManager.IsManualCalculation Then
            stateManager.SetToManual()
            manualCalc = True
        End If

        Dim rvalRanges As New List(Of IRange)

        'Get what appear to be dependents
        If (range.Dependents IsNot Nothing) Then
            For Each range2 As IRange In range.Dependents.Areas
                Call rvalRanges.AddRange(range2.Cells)
            Next
        End If

        'Now attempt to follow arrows
        range.ShowDependents(False)

        Dim fromAddress As String = "='" + range.Worksheet.Name + "'!" + range.Address
        ' Follows link n of the first arrow. The loop ends on an error, on a return to the source,
        ' or on a multi-cell target.
        For divisor As Integer = 1 To Integer.MaxValue
            Dim dependent As IRange = Nothing
            Try
                'Will error when we go off the screen
                dependent = range.NavigateArrow(False, 1, divisor)
            Catch ex As Exception
                Exit For
            End Try

            If dependent IsNot Nothing Then

                'Make sure we haven't navigated back to the source, and got a single cell
                If "='" + dependent.Worksheet.Name + "'!" + dependent.Address <> fromAddress And dependent.Cells.Count = 1 Then

                    rvalRanges.Add(dependent)

                Else

                    'We are in the wrong universe
                    Exit For

                End If
            End If

        Next

        'Reset
        range.ShowDependents(True)

        'Restore
        If manualCalc Then stateManager.RestoreFromManual()

        Return rvalRanges
    End Function

End Module
End Namespace
