Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The jobs that wait in the background until Excel is idle and then check the sheet on the
''' thread that started them (through its dispatcher, which Excel's message loop pumps): zero
''' suppression applied again after a refresh, the objects that depend on a changed cell
''' refreshed, locked formulas locked again after a refresh that included them.
''' </summary>
<Collection("AddIn")>
Public Class DispatcherJobTests

    Private Shared Function NewSheet() As IWorksheet
        AddIn.ActivateBehindTheLicenceCheck()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Activate()
        Return sheet
    End Function

    <Fact>
    Public Sub A_refresh_suppresses_the_zero_rows_of_the_sheet_again_once_Excel_is_idle()
        Dim sheet = NewSheet()
        sheet.Range("A1").Value = 1.0
        sheet.Range("A2").Value = 0.0
        sheet.Range("A3").Value = 2.0
        sheet.Range("A1:A3").Select()
        Call New InsightRibbon().SetSuppressionButton_Action(Nothing)

        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            MenuItems.XDIFRefreshSelectedWorksheets(False)
            Assert.True(AddIn.RunMessageLoopUntil(Function() CBool(sheet.Range("A2").EntireRow.Hidden)))
            Assert.Empty(guard.Closed)
        End Using
        Assert.False(CBool(sheet.Range("A1").EntireRow.Hidden))
    End Sub

    <Fact>
    Public Sub A_refresh_with_the_suppression_range_below_the_used_cells_shows_no_error()
        Dim sheet = NewSheet()
        sheet.Range("A1").Value = 1.0
        sheet.Range("A5:A6").Select()
        Call New InsightRibbon().SetSuppressionButton_Action(Nothing)

        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            MenuItems.XDIFRefreshSelectedWorksheets(False)
            Assert.Empty(guard.Closed)
        End Using
    End Sub

    <Fact>
    Public Sub A_changed_argument_cell_refreshes_the_list_that_uses_it()
        Dim sheet = NewSheet()
        sheet.Range("A1").Value = "South"
        sheet.Range("B2").Select()
        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            ListAndTableFunctions.InsertList(New DataList(sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))
            Dim dialog = Application.OpenForms.OfType(Of ArgumentsDialog)().Single()
            Dim box = dialog.Controls.Find("valueTextbox00", True).Single()
            box.Focus()
            box.Text = "=A1"
            ' Options: refresh automatically.
            dialog.SettingsAndValues.Options.RefreshMode = RefreshUpdateMode.Automatic
            dialog.ButtonOK.PerformClick()
            Assert.True(AddIn.RunMessageLoopUntil(Function() "Beta plc".Equals(sheet.Range("B3").Value)))

            ' A region with as many customers, so the list keeps its size.
            sheet.Range("A1").Value = "East"
            Assert.True(AddIn.RunMessageLoopUntil(Function() "Delta LLC".Equals(sheet.Range("B3").Value)))
            Assert.Empty(guard.Closed)
        End Using
    End Sub

    <Fact>
    Public Sub Locked_formulas_refreshed_with_the_sheet_are_locked_again_afterwards()
        Dim sheet = NewSheet()
        sheet.Range("A1").Formula = "=REGIONBALANCE(""North"")"
        sheet.Range("A1").Select()
        Using guard = LockFormulasTests.User()
            Call New InsightRibbon().LockFormulasRangeButton_Action(Nothing)
            Assert.Contains(".LOCKED(", CStr(sheet.Range("A1").Formula))

            ' "Include locked formulas" ticked in the refresh prompt.
            MessageBoxCheckBox.CheckBoxChecked = True
            MenuItems.XDIFRefreshSelectedWorksheets(False)
            Assert.Equal("=REGIONBALANCE(""North"")", sheet.Range("A1").Formula)

            Assert.True(AddIn.RunMessageLoopUntil(Function() CStr(sheet.Range("A1").Formula).Contains(".LOCKED(")))
            ' The messages the lock and the relock queued are answered before the user leaves.
            While ExcelDna.Integration.ExcelAsyncUtil.RunQueuedMacros(Sub(ex) Throw ex) > 0
            End While
            Assert.DoesNotContain(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
    End Sub

End Class
