Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Insert Visualisation (the ribbon's gallery): the shipped visualisation is placed at the
''' active cell as an object of the sheet, and the visualisation add-in's macro draws its control
''' there (here the stand-in VisualisationMacros, a shape captioned with the description).
''' </summary>
<Collection("AddIn")>
Public Class VisualisationTests

    <Fact>
    Public Sub An_inserted_visualisation_is_drawn_at_the_active_cell()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("C3").Select()

        Using guard As New DialogGuard()
            Call New InsightRibbon().VisualisationDynamicGalleryButton_Action(Nothing, "Balance", 0)
            Assert.Empty(guard.Closed)
        End Using

        Assert.NotNull(DestinationRangeHelpers.GetDestinationRangeName(sheet.Range("C3")))
        Dim control = sheet.Shapes.Single()
        Assert.Equal("Balance gauge", control.TextFrame.Characters().Text)
        Assert.Equal(CDbl(sheet.Range("C3").Left), CDbl(control.Left), 0)
    End Sub

End Class
