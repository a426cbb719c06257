Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

#Region " Extensions "

Namespace Fenmetia.Insight
Public Module IRange_TryClear
    <Extension()>
    Public Function TryClearOutlineX(range As IRange, clearRows As Boolean) As Boolean
        Dim retVal As Boolean = True
        Dim rowcol As IRange = If(clearRows, range.Rows(0), range.Columns(0))
        Try
            ' Mixed levels (DBNull) or a level above 1 clear the outline. Level 1 means no
            ' grouping, so nothing is done.
            If IsDBNull(rowcol.OutlineLevel) Then
                range.ClearOutline()
            ElseIf CInt(rowcol.OutlineLevel) > 1 Then
                ' we do this to prevent the built-in error box from popping up.
                range.ClearOutline()
            End If
        Catch e As Exception
            ' Any failure is reported as False, never thrown.
            retVal = False
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Tries to clear the content from the <paramref name="range" /> specified. This method also removes
    ''' bold, resets the number format to general and removes the borders.
    ''' </summary>
    ''' <param name="range">The range.</param>
    ''' <param name="maxErrors">The max errors.</param>
    ''' <returns>The number of errors.</returns>
    <Extension()>
    Public Function TryClearX(range As IRange, Optional maxErrors As Integer = -1, Optional canClearFormats As Boolean = True) As Integer
        Dim errors As Integer

        ' first, activate manual calc
        Dim mgr As New ExcelStateManager
        ' Settings go to manual for the clear and are restored in the Finally, even when the error
        ' limit throws.
        mgr.SetToManual()

        ' -1 allows up to one failure per cell. With maxErrors 3, the third failing cell throws
        ' "Maximum number of errors exceeded"; with 0, the first does.
        If maxErrors = -1 Then maxErrors = range.Cells.Count
        Try

            ' what kind of range are we dealing with? can it be read as array or must we select cells and work with each?
            If (IsDBNull(range.Cells.Locked) OrElse CBool(range.Cells.Locked)) Or range.ContainsMergedCellsX() Then
                For Each cell As IRange In range.Cells
                    Dim result As Boolean = False
                    Try
                        cell.MergeArea.ClearContents()
                        result = True
                    Catch ex As Exception
                        errors += 1
                        If errors >= maxErrors Then Throw New Exception("Maximum number of errors exceeded", ex)
                    End Try
                    ' After one formatting failure canClearFormats stays False, and the remaining
                    ' cells only have their contents cleared.
                    If result And canClearFormats Then
                        Try
                            cell.Font.Bold = False
                            cell.NumberFormat = "General"
                            For i As Integer = 5 To 12 Step 1
                                cell.Borders(CType(i, xlBordersIndex)).LineStyle = xlLineStyle.xlLineStyleNone
                            Next
                        Catch
                            ' too bad, so sad - don't clear formats - they're borked...
                            canClearFormats = False
                        End Try
                    End If
                Next
            Else
                Dim result As Boolean = False
                Try
                    range.ClearContents()
                    result = True
                Catch ex As Exception
                    ' On the whole-range path a failure counts one error and never throws,
                    ' whatever maxErrors is.
                    errors += 1
                End Try
                If result And canClearFormats Then
                    Try
                        range.Font.Bold = False
                        range.NumberFormat = "General"
                        For i As Integer = 5 To 12 Step 1
                            range.Borders(CType(i, xlBordersIndex)).LineStyle = xlLineStyle.xlLineStyleNone
                        Next
                    Catch ex As Exception
                        canClearFormats = False
                    End Try
                End If
            End If

        Finally

            ' Set back to original value
            mgr.RestoreFromManual()

        End Try

        ' Only content-clearing failures are counted. Formatting failures are not.
        Return errors
    End Function

End Module
End Namespace

#End Region
