''' <summary>
''' Ranges and their settings worked through the add-in's range extensions and NameManager over
''' the Excel provider.
''' </summary>
<Collection("Insight")>
Public Class RangeExtensionTests

    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        _sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
    End Sub

    <Fact>
    Public Sub ZeroSuppression_ExcludedWholeByOneOfSeveralAreas_LeavesNothing()
        _sheet.Names.Add(NameManager.COLLAPSERANGE, _sheet.Range("A1:B2"))
        ' The exclusion refers to two areas. The first, A1:B2, covers the whole collapse range, so
        ' nothing is left and the result is Nothing.
        _sheet.Names.Add(NameManager.SUPPRESSIONEXCLUDE, $"={_sheet.Name}!$A$1:$B$2,{_sheet.Name}!$D$4")

        Assert.Null(NameManager.GetResolvedZeroSuppresion(_sheet))
    End Sub

    <Fact>
    Public Sub FormulaStrings_TwoCellsWithTheSameFormula_GiveOneStringEach()
        _sheet.Range("A1").Formula = "=1+1"
        _sheet.Range("C1").Formula = "=1+1"

        ' One range with two areas gives one string per cell, even though both cells hold the same
        ' formula.
        Assert.Equal({"=1+1", "=1+1"}, _sheet.Range("A1,C1").FormulaStrings())
    End Sub

    <Fact>
    Public Sub PivotRelocation_WithoutDestination_IsRefused()
        ' No destination name exists for this pivot id, so the update returns False.
        Assert.False(NameManager.UpdatePivotTableDestinationRange("123456789012345678", _sheet.Range("A1")))
    End Sub

    <Fact>
    Public Sub CountNonBlanks_OfASheetThatIsNotActive_CountsThatSheet()
        _sheet.Range("A1:A3").Value = 7
        ' Adding a workbook makes another sheet active. The count must still read _sheet: A1:A3
        ' hold values and A4:A5 are blank, which gives 3.
        TestSetup.Application.Workbooks.Add()

        Assert.Equal(3, _sheet.Range("A1:A5").CountNonBlanksX())
    End Sub

End Class
