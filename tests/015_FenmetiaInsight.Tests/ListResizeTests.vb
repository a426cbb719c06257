Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' A list refreshed to more or fewer rows than it had: the formulas that refer to its rows follow
''' it (the add-in finds them through Excel's tracer arrows).
''' </summary>
<Collection("AddIn")>
Public Class ListResizeTests

    <Fact>
    Public Sub A_list_that_grows_on_refresh_is_still_summed_whole()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        ' Totals of the list's balance column, on its sheet and on another.
        Dim other As IWorksheet = book.Worksheets.Add()
        other.Range("A1").Formula = "=SUM(" & sheet.Name & "!C3:C4)"
        sheet.Activate()
        sheet.Range("E2").Formula = "=SUM(C3:C4)"
        sheet.Range("A1").Value = "North"

        Using guard As New DialogGuard(Function(f) TypeOf f Is XDIFMsgBox)
            ' The Customers list at B2, its region taken from A1 and refreshed when A1 changes.
            sheet.Range("B2").Select()
            ListAndTableFunctions.InsertList(New DataList(sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))
            Dim dialog = Application.OpenForms.OfType(Of ArgumentsDialog)().Single()
            Dim box = dialog.Controls.Find("valueTextbox00", True).Single()
            box.Focus()
            box.Text = "=A1"
            dialog.SettingsAndValues.Options.RefreshMode = RefreshUpdateMode.Automatic
            dialog.ButtonOK.PerformClick()
            Assert.True(AddIn.RunMessageLoopUntil(Function() "Gamma Inc".Equals(sheet.Range("B4").Value)))

            ' South has one customer: the totals keep the row that is left.
            sheet.Range("A1").Value = "South"
            Assert.True(AddIn.RunMessageLoopUntil(Function() "Beta plc".Equals(sheet.Range("B3").Value) AndAlso sheet.Range("B4").Value Is Nothing))
            Assert.Equal("=SUM(C3:C3)", sheet.Range("E2").Formula)

            ' North again: the totals take in both rows.
            sheet.Range("A1").Value = "North"
            Assert.True(AddIn.RunMessageLoopUntil(Function() "Gamma Inc".Equals(sheet.Range("B4").Value)))
            Assert.Empty(guard.Closed)
        End Using
        Assert.Equal("=SUM(C3:C4)", sheet.Range("E2").Formula)
        Assert.Equal("=SUM(" & sheet.Name & "!C3:C4)", other.Range("A1").Formula)
        Assert.Equal(1510.5, CDbl(sheet.Range("E2").Value))
    End Sub

End Class
