Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Lock and unlock formulas from the ribbon (LockFormulasDialog, then the confirmation): a
''' locked formula keeps its value and no refresh changes it until it is unlocked; dropping
''' leaves the values.
''' </summary>
<Collection("AddIn")>
Public Class LockFormulasTests

    ''' <summary>The user: picks the option named in LockFormulasDialog and answers OK to every box.</summary>
    Friend Shared Function User(Optional lockOption As String = "Lock formulas") As DialogGuard
        ' There is no filter, so every form shown is handled. On LockFormulasDialog the named
        ' radio button is checked before OK is pressed.
        Return New DialogGuard(act:=Sub(f)
                                        ' Only the form's controls and their direct children are
                                        ' searched.
                                        Dim controls = f.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(c.Controls.Cast(Of Control)()))
                                        If TypeOf f Is LockFormulasDialog Then
                                            ' Single throws if no radio button carries exactly
                                            ' that text, failing the test.
                                            controls.OfType(Of RadioButton)().Single(Function(r) r.Text = lockOption).Checked = True
                                        End If
                                        ' The caption must be exactly "OK", with no mnemonic
                                        ' ampersand. A form without such a button is closed
                                        ' instead.
                                        Dim ok = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "OK")
                                        If ok Is Nothing Then f.Close() Else ok.PerformClick()
                                    End Sub)
    End Function

    Private Shared Function NewSheet() As IWorksheet
        ' FunctionTests.LoadFunctions comes first so that REGIONBALANCE is defined. A2 holds a
        ' plain formula that locking must leave untouched.
        FunctionTests.LoadFunctions()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Formula = "=REGIONBALANCE(""North"")"
        sheet.Range("A2").Formula = "=1+1"
        Return sheet
    End Function

    <Fact>
    Public Sub A_range_locked_and_unlocked_gets_its_formula_back()
        Dim sheet = NewSheet()
        Dim ribbon As New InsightRibbon()
        sheet.Range("A1:A2").Select()

        Using guard = User()
            ribbon.LockFormulasRangeButton_Action(Nothing)
            ' A locked formula calls REGIONBALANCE.LOCKED with the same argument.
            Assert.Contains("REGIONBALANCE.LOCKED(""North"")", CStr(sheet.Range("A1").Formula))
            Assert.Equal("=1+1", sheet.Range("A2").Formula)

            ribbon.UnlockFormulasRangeButton_Action(Nothing)
            Assert.Equal("=REGIONBALANCE(""North"")", sheet.Range("A1").Formula)
            Assert.DoesNotContain(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using
    End Sub

    <Fact>
    Public Sub The_workbook_and_the_selected_sheets_are_locked_unlocked_and_dropped()
        Dim sheet = NewSheet()
        Dim other As IWorksheet = sheet.Parent.Worksheets.Add()
        other.Range("B1").Formula = "=REGIONBALANCE(""South"")"
        Dim ribbon As New InsightRibbon()

        Using guard = User()
            ribbon.LockFormulasWorkbookButton_Action(Nothing)
            Assert.Contains(".LOCKED(", CStr(sheet.Range("A1").Formula))
            Assert.Contains(".LOCKED(", CStr(other.Range("B1").Formula))

            ribbon.UnlockFormulasWorkbookButton_Action(Nothing)
            Assert.Equal("=REGIONBALANCE(""South"")", other.Range("B1").Formula)

            other.Select(True)
            ribbon.LockFormulasWorksheetButton_Action(Nothing)
            Assert.Contains(".LOCKED(", CStr(other.Range("B1").Formula))
            ' Only the selected sheet, other, is locked, and sheet's A1 keeps its plain formula.
            Assert.Equal("=REGIONBALANCE(""North"")", sheet.Range("A1").Formula)
            ribbon.UnlockFormulasWorksheetButton_Action(Nothing)
            Assert.Equal("=REGIONBALANCE(""South"")", other.Range("B1").Formula)
            Assert.DoesNotContain(guard.Closed, Function(title) title.StartsWith("XDIFMsgBox"))
        End Using

        Using guard = User("Drop formulas (keep the values)")
            ribbon.LockFormulasButton_Action(Nothing)
            ' The drop is expected to remove the formula on other, which is still selected, while
            ' sheet's A1 keeps its formula.
            Assert.False(CBool(other.Range("B1").HasFormula))
            Assert.True(CBool(sheet.Range("A1").HasFormula))
        End Using
    End Sub

End Class
