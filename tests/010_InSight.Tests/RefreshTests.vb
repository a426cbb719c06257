''' <summary>
''' Refresh of locked cells: the cells unlocked for a refresh are relocked afterwards, but not
''' while any of them still shows #N/A (its value has not arrived yet).
''' </summary>
<Collection("Insight")>
Public Class RefreshTests

    <Fact>
    Public Sub RelockWaits_WhileACellToRelockShowsNA()
        Dim sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Formula = "=NA()"
        sheet.Range("A2").Value = 5
        RefreshHelpers.SetCellsToRelock({sheet.Range("A1"), sheet.Range("A2")}, sheet)
        Try
            Assert.True(RefreshHelpers.RelockCellsContainNA())

            sheet.Range("A1").Value = 12
            Assert.False(RefreshHelpers.RelockCellsContainNA())
        Finally
            RefreshHelpers.SetCellsToRelock(New List(Of KeyValuePair(Of String, String)))
        End Try
    End Sub

End Class
