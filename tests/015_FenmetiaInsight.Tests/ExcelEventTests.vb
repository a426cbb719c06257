Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Excel's events as the activated add-in handles them (ExcelHandlers, attached by activation):
''' the lookup button goes when the selection leaves a validation list, and lookup buttons are not
''' saved with or left in a closing workbook.
''' </summary>
<Collection("AddIn")>
Public Class ExcelEventTests

    Private Shared Function HasLookupButton(sheet As IWorksheet) As Boolean
        Return sheet.Shapes.Any(Function(shape) shape.Name = IRange_lookupButtons.LookupButtonName)
    End Function

    <Fact>
    Public Sub Saving_closing_and_selecting_outside_a_list_remove_the_lookup_button()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        Using guard As New DialogGuard()
            sheet.Range("B2").ShowLookupButton(Nothing)
            sheet.Range("D4").Select()
            Assert.False(HasLookupButton(sheet))

            sheet.Range("B2").ShowLookupButton(Nothing)
            book.SaveAs(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx"))
            Assert.False(HasLookupButton(sheet))

            sheet.Range("B2").ShowLookupButton(Nothing)
            book.Close(False)
            Assert.Empty(guard.Closed)
        End Using
        Assert.False(HasLookupButton(sheet))
    End Sub

End Class
