''' <summary>
''' The budget sheet: its budget, period and nominal ranges are marked with Define Budget Ranges,
''' and Build Import Sheet flattens them into one row per budget, nominal and period.
''' </summary>
<Collection("Dream")>
Public Class BudgetTests

    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        ' The configuration is loaded before Application is read here; either order works because
        ' each is set up once per process.
        TestSetup.LoadConfiguration()
        Dim app = TestSetup.Application
        app.Workbooks.Add()
        ' ActiveSheet is the first sheet of the workbook just added.
        _sheet = app.ActiveSheet
        ' The layout: budget code B1 in A2, periods 21.1 and 21.2 across C1:D1, nominals 4000 and
        ' 4010 down B2:B3, and values in C2:D3 with D3 left empty.
        _sheet.Range("A2").Value = "B1"
        _sheet.Range("C1:D1").Value = New Object(,) {{"21.1", "21.2"}}
        _sheet.Range("B2:B3").Value = New Object(,) {{"4000"}, {"4010"}}
        _sheet.Range("C2:D3").Value = New Object(,) {{100, 110.5}, {200, Nothing}}
    End Sub

    <Fact>
    Public Sub DefineBudgetRanges_MarksTheRangesOfTheSheet()
        ' The answer for the Define Budget Ranges dialog is registered before the command that
        ' opens it. It types the ranges, chooses nominal detail and clicks OK.
        TestSetup.WhenOpen(Of DefineBudgetRanges)(Sub(dialog)
                                                       dialog.BudgetCodeTextBox.Text = "A2"
                                                       dialog.PeriodTextBox.Text = "C1:D1"
                                                       dialog.NominalSegment1TextBox.Text = "B2:B3"
                                                       dialog.NominalDetailRadioButton.Checked = True
                                                       dialog.OK_Button.PerformClick()
                                                   End Sub)

        MenuItems.DefineBudgetRangesButton_Command()

        Assert.Empty(TestSetup.Messages())
        Assert.Equal("$A$2", NameManager.GetBudgetRange().Address(True, True))
        Assert.Equal("$C$1:$D$1", NameManager.GetPeriodRange().Address(True, True))
        Assert.Equal("$B$2:$B$3", NameManager.GetNominalRange(1).Address(True, True))
        ' The nominal detail choice is stored as "N".
        Assert.Equal("N", NameManager.GetNomAccountSetting())
    End Sub

    <Fact>
    Public Sub BuildImportSheet_ListsEachNominalAndPeriod_WithItsValue()
        ' Saves the same ranges directly, skipping the dialog: nominals B2:B3, no account ranges,
        ' "N", budget A2 and periods C1:D1.
        NameManager.SaveBudgetRanges({_sheet.Range("B2:B3")}, Nothing, "N", _sheet.Range("A2"), _sheet.Range("C1:D1"), 0, 0)

        MenuItems.BuildImportSheetButton_Command()

        Assert.Empty(TestSetup.Messages())
        Dim import = TestSetup.Application.ActiveWorkbook.Worksheets("Import Sheet")
        ' Reads the first five rows over six columns, joining each row with "|". Empty cells give
        ' empty strings.
        Dim rows = Enumerable.Range(1, 5).Select(Function(r) String.Join("|", Enumerable.Range(1, 6).Select(Function(c) CStr(import.Cells(r, c).Value)))).ToList()
        ' Period "21.1" splits into year 21 and period 1, and values are shown with two decimals,
        ' so 110.5 becomes "110.50". The empty D3 gives an empty value, and Account stays blank
        ' because no account range was saved.
        Assert.Equal({"Budget Code|Nominal|Account|Year|Period|Value",
                      "B1|4000||21|1|100.00", "B1|4000||21|2|110.50",
                      "B1|4010||21|1|200.00", "B1|4010||21|2|"}, rows)
    End Sub

    <Fact>
    Public Sub BuildImportSheet_WithoutRanges_SaysWhatIsMissing()
        ' This fresh workbook has no saved ranges.
        MenuItems.BuildImportSheetButton_Command()

        Assert.Single(TestSetup.Messages(), Function(m) m.Contains("There are missing ranges in this Workbook"))
        ' The command stops before it makes an Import Sheet.
        Assert.DoesNotContain(TestSetup.Application.ActiveWorkbook.Worksheets.Cast(Of IWorksheet)(), Function(w) w.Name = "Import Sheet")
    End Sub

End Class
