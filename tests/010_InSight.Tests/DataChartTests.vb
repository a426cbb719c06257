''' <summary>
''' A chart's settings, kept in names of the sheet the chart is on.
''' </summary>
<Collection("Insight")>
Public Class DataChartTests

    <Fact>
    Public Sub Save_OfAChartOpenedById_KeepsTheSettingsItDidNotRead()
        Dim sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
        Dim id = "638000000000000001"
        ' Created with every setting, including quantity range B2:B4, and saved to the sheet's
        ' names.
        Dim created As New DataChart(id, sheet.Range("A2:A4"), sheet.Range("B2:B4"), New List(Of IRange) From {sheet.Range("C2:C4")},
                                     New List(Of Integer) From {255}, False, "Costs", New List(Of Object) From {"Price"},
                                     New List(Of IRange), New List(Of Integer), New List(Of Object), "A", False, "4")
        created.Save()

        ' Opened by id, only ShowLabels is changed before saving again; the reread must show the
        ' new ShowLabels and still hold the quantity range saved at creation.
        Dim opened As New DataChart(id, TestSetup.Application) With {.ShowLabels = True}
        opened.Save()

        Dim reread As New DataChart(id, TestSetup.Application)
        Assert.True(reread.ShowLabels)
        Assert.Equal("$B$2:$B$4", reread.QuantityRange.Address(True, True))
    End Sub

End Class
