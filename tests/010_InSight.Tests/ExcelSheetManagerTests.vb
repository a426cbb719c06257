''' <summary>
''' Sheet names as the add-in gives them.
''' </summary>
<Collection("Insight")>
Public Class ExcelSheetManagerTests

    <Fact>
    Public Sub RenameSheet_ToItsOwnNameInOtherCase_TakesThatName()
        Dim sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
        sheet.Name = "budget"

        ExcelSheetManager.RenameSheet(sheet, "Budget")

        Assert.Equal("Budget", sheet.Name)
    End Sub

End Class
