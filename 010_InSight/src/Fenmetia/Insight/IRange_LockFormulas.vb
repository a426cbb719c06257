Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module IRange_LockFormulas

    ''' <summary>
    ''' Marker written in front of each formula when the range overlaps a table, so the cell first
    ''' receives plain text; it must not otherwise occur in a formula, because the Replace below
    ''' removes it wherever it is followed by "=".
    ''' </summary>
    Private Const LockedFormulaPrefix As String = "LOCKEDFORMULA"

    ''' <summary>
    ''' Enables protection of formulas by prefixing formulas with text that can be replaced after sheet protection is enabled.
    ''' </summary>
    ''' <param name="target">the Excel.Range to Lock</param>
    ''' <returns>Number of formulas locked.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function LockFormulas(ByVal target As IRange, ByVal formulaNames As IEnumerable(Of String)) As Integer

        'looking for a set of cells ONLY containing formulas.
        Dim workingRange As IRange = target.Application.Intersect(ActualUsedRange(target.Worksheet), target)

        'help the impatient user not use a workbook level name and get an error
        DropFormulasHelper.ThrowIfErrorValues(workingRange, "Locking", xlError.xlErrNA)

        'more special limits
        Dim formulaRange As IRange = GetCellsWithFormulas(workingRange)
        ' Stays 0 when the range holds no formulas, and then no application setting is touched.
        Dim lockedCount As Integer = 0 'returns the number of cells locked.

        If formulaRange IsNot Nothing Then

            'Calculation will be set back to this value when we finish
            Dim calcMode As CalculationMode = formulaRange.Application.Calculation

            'autocorrect.autofillformulasinlists initially holds the incoming value, but gets clobbered
            'when we set formula range to calculating = manual, then gets reset to true.
            'That property gets set back to this value at the end.
            Dim autoCorrectSetting As Boolean = formulaRange.Application.AutoCorrect.AutoFillFormulasInLists

            'similarly autofilter(autofilterinfo) initially holds current state of filters headers in formularange,
            'but gets clobbered when we show all data. make sure is set back at end
            Dim previousAutoFilterSetting As AutoFilterInfo = Nothing
            ' The three settings are captured before the Try, so the Finally block can always
            ' restore them, even when locking throws part way through.
            Try
                'Because the 'Range.Text' may not match the 'Range.Value' because the
                'Cell Formatting Doesn't Match the Range.Value DataType, we pull only the formulas
                'and clear the contents of the formulaRange.

                formulaRange.Application.Calculation = CalculationMode.Manual
                ' Turned off while formulas are rewritten and put back in the Finally block, so
                ' Excel does not fill a written formula down a list column.
                formulaRange.Application.AutoCorrect.AutoFillFormulasInLists = False
                'Lock-Formula does not play well with AutoFilters
                'Also, IsA Table return filter info 
                If formulaRange.HasFiltering AndAlso target.Worksheet.FilterMode Then
                    With target.Worksheet
                        ' The filter state is saved before ShowAllData clears it, and the Finally
                        ' block re-applies it. When no filter was active it stays Nothing and
                        ' nothing is re-applied.
                        previousAutoFilterSetting = .GetAutoFilter()
                        .ShowAllData()
                    End With
                End If

                'Excel protection doesn't recalculate; this may be a bit too aggressive.
                lockedCount = GetCellsToDrop(formulaRange, formulaNames, DropMode.Formulas, Nothing).LockFormulas(formulaNames)

            Catch ex As Exception
                'Common causes of this error that we trap for reporting purposes.
                'Unable to Set the Value Property
                'Unable to set the Formula2 property of class Range. #N/A #N/A #N/A...
                'We normally see this when Create Sheet or Dimension sheet is run twice in succesion (unprotect/protect issue). 
                'A recalculate fixes it.
                DropFormulasHelper.ThrowIfErrorValues(workingRange, "Locking", xlError.xlErrRef)
                ' Each of these checks throws its own exception naming the cause. Only when
                ' neither finds an error is the original exception rethrown with its stack intact.
                DropFormulasHelper.ThrowIfRefErrorsInFormulas(workingRange, "Locking")
                Throw

            Finally
                ' Restores calculation mode, autofill and filters on both success and failure.
                formulaRange.Application.Calculation = calcMode
                formulaRange.Application.AutoCorrect.AutoFillFormulasInLists = autoCorrectSetting
                If previousAutoFilterSetting IsNot Nothing Then 'reset AutoFilter
                    target.Worksheet.EnableAutoFilter(previousAutoFilterSetting)
                End If
            End Try
        End If

        Return lockedCount

    End Function

    ''' <summary>
    ''' Rewrites every formula in each range through RangeHelpers.LockFormula, using the values
    ''' cached before any cell is written. Returns the number of cells processed.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function LockFormulas(ByVal ranges As ICollection(Of IRange), ByVal formulaNames As IEnumerable(Of String)) As Integer

        'cache the original formula values as they get lost when we overwrite formulas.
        Dim originalFormulaValues As New Dictionary(Of IRange, Object(,))
        For Each rng In ranges

            Dim arrayValues = rng.ToArrayValues
            ' Any #N/A aborts the whole call before the first range is written, so a failure
            ' leaves every range unchanged.
            If arrayValues.Cast(Of Object).Where(Function(item) Equals(item, xlError.xlErrNA)).Any Then
                Throw New InsightException("Lock formulas failed due to #N/A values detected in cells " & _
                    rng.Worksheet.Name & "!" & rng.Address(True, True, xlReferenceStyle.xlA1, False, Nothing) & _
                    " If your worksheet is currently recalculating, please wait For calculation to complete and try again.")
            End If
            ' If the same range key appears twice in ranges, Add throws.
            originalFormulaValues.Add(rng, arrayValues)
        Next

        Dim cellCount As Integer = 0
        For Each rng In ranges

            'See FORMULA article in Excel Help Index: Evaluation, circular references, and precision in calculation.
            'This value (.Value2) is the unrounded real value of the cell.
            'The value is truncated to 15 significant digits, which would be the number that is displayed if 
            'you were to set the Number Format to as many as 15 decimal places.
            'Rounding is done according to the number format or according to what is displayed in the cell.
            Dim originalFormulasArray As Object(,) = originalFormulaValues(rng)

            'Current formulas don't include spill data
            Dim formulasArray As Object(,) = rng.ToArrayFormulas
            ' Overlapping a table decides whether the marker prefix and the Replace pass below are
            ' used.
            Dim containsTables As Boolean = rng.IntersectsTable

            For rowIndex As Integer = formulasArray.GetLowerBound(0) To formulasArray.GetUpperBound(0)
                For colIndex = formulasArray.GetLowerBound(1) To formulasArray.GetUpperBound(1)
                    ' The values array is read with the formula array's indices, so ToArrayValues
                    ' and ToArrayFormulas must return arrays with the same bounds for the same
                    ' range.
                    formulasArray(rowIndex, colIndex) =
                        String.Concat(If(containsTables, LockedFormulaPrefix, ""),
                        RangeHelpers.LockFormula(Convert.ToString(formulasArray(rowIndex, colIndex)),
                                                 originalFormulasArray(rowIndex, colIndex),
                                                 formulaNames))
                    cellCount += 1 'cellCount returns the number of formulas locked.
                Next
            Next

            rng.Formula2 = formulasArray

            If containsTables Then
                ' Turns the marker text back into a real formula by removing the marker before
                ' "=". Only table ranges went through the text step.
                rng.Replace(LockedFormulaPrefix & "=", "=", xlLookAt.xlPart, Nothing, False, False, Nothing, Nothing)
            End If

        Next

        Return cellCount

    End Function

End Module
End Namespace
