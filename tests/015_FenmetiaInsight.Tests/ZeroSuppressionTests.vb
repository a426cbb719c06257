Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Zero suppression from the ribbon's Suppression group: the suppression and exclude ranges are
''' set from the selection, Suppress hides the rows of the range that are all zero or blank (not
''' those excluded), Unsuppress shows them, Clear forgets the ranges.
''' </summary>
<Collection("AddIn")>
Public Class ZeroSuppressionTests

    ''' <summary>A sheet whose rows 2 and 3 are zero or blank, row 4 zero, rows 1 and 5 not.</summary>
    Private Shared Function NewSheet() As IWorksheet
        AddIn.StartExcel()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Value = 1.0
        sheet.Range("A2").Value = 0.0
        sheet.Range("B2").Value = 0.0
        sheet.Range("A4").Value = 0.0
        sheet.Range("B5").Value = "text"
        Return sheet
    End Function

    Private Shared Function HiddenRows(sheet As IWorksheet) As IEnumerable(Of Integer)
        Return Enumerable.Range(1, 5).Where(Function(row) CBool(sheet.Range("A" & row).EntireRow.Hidden))
    End Function

    <Fact>
    Public Sub Suppress_hides_the_zero_rows_but_the_excluded_and_unsuppress_and_clear_undo_it()
        Dim sheet = NewSheet()
        Dim ribbon As New InsightRibbon()
        Using guard As New DialogGuard()
            sheet.Range("A1:B5").Select()
            ribbon.SetSuppressionButton_Action(Nothing)
            sheet.Range("A4:B4").Select()
            ribbon.SetExcludeButton_Action(Nothing)

            ribbon.SuppressButton_Action(Nothing)
            Assert.Equal({2, 3}, HiddenRows(sheet))

            ribbon.UnsuppressButton_Action(Nothing)
            Assert.Empty(HiddenRows(sheet))

            ribbon.ClearRangesButton_Action(Nothing)
            Assert.Null(NameManager.GetZeroSuppresion(sheet))
            Assert.Null(NameManager.GetExcludeZeroSuppression(ExcelProviders.Application))
            Assert.Empty(guard.Closed)
        End Using
    End Sub

End Class
