Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Windows.Forms
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Budget Upload Ranges and Budget Upload, as their controllers run them: the settings are
''' loaded into the view model, validated and saved as the sheet's names; the upload reads the
''' selected sheets back through those names, builds the budgets, posts them and writes the
''' summary sheet.
''' </summary>
Public Class BudgetTests

    ''' <summary>
    ''' Periods across (column headers), the sheet's accounts down (row headers), and one cell each
    ''' for the subsidiary and the category.
    ''' </summary>
    Friend Shared Function BudgetSheet(host As Host, name As String, ParamArray accounts As Object()()) As IWorksheet
        ' Row 1 holds a blank, the periods in B1:C1, a blank, and the subsidiary in E1.
        Dim rows As New List(Of Object()) From {New Object() {Nothing, "Jan 2024", "Feb 2024", Nothing, "Parent Company"}}
        rows.AddRange(accounts)
        ' The first account row gets a blank D and the category in E2. At least one account row is
        ' needed, or rows(1) is out of range. For example, {"6000", 10, 10} becomes 6000, 10, 10,
        ' blank, "Standard".
        rows(1) = rows(1).Concat({Nothing, "Standard"}).ToArray()
        Return host.Sheet(name, rows.ToArray())
    End Function

    ''' <summary>What BudgetUploadSettingsController does from ShowForm to Save.</summary>
    Friend Shared Sub DefineRanges(host As Host, sheet As IWorksheet, accounts As String, Optional classes As String = "", Optional region As String = "")
        ' The sheet is made active, as it would be when the ribbon form opens on it.
        sheet.Activate()
        Dim names As New BudgetImportNameManager(host.Application, sheet)
        Dim settings As New BudgetUploadSettingsViewModelStrict(host.Application)
        ' Load comes first, so any setting not assigned below keeps its saved value.
        names.Load(sheet, settings)
        With settings
            .Accounts = accounts : .AccountDetail = "Row Headers" : .IsAccountCode = True
            ' These addresses match the BudgetSheet layout: periods B1:C1, subsidiary E1, category
            ' E2.
            .Periods = "$B$1:$C$1" : .PeriodDetail = "Column Headers"
            .Subsidiaries = "$E$1" : .BudgetCategory = "$E$2" : .Classes = classes
            ' A Region segment is set only when an address is passed. Otherwise CustomSegments
            ' stays as Load left it.
            If region <> "" Then .CustomSegments = {New BudgetUploadFieldDefinition With {.Name = "Region", .Value = region}}
        End With
        ' Validation runs before the names are saved. The invalid-range test relies on this to
        ' check that a refused setting saves no names.
        Validator.ValidateObject(settings, New ValidationContext(settings), True)
        names.SaveBudgetUploadSheetSettings(settings)
    End Sub

    ''' <summary>The ribbon's Budget Upload Ranges: the form opened on the active sheet, and its view.</summary>
    Private Shared Function OpenRanges(host As Host) As BudgetUploadSettingsUserControl
        Call New BudgetUploadSettingsController(host.Application).ShowForm()
        ' The newest open form with this title is taken. Its first control is the settings view.
        Return DirectCast(Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Budget Upload Ranges").Controls(0), BudgetUploadSettingsUserControl)
    End Function

    ''' <summary>The address box and detail list of the view's row captioned <paramref name="caption"/>.</summary>
    Private Shared Function Row(view As Control, caption As String) As (Address As TextBox, Detail As ComboBox)
        ' The rows sit in one TableLayoutPanel: the caption label, the address box in column 1 and
        ' the detail list in column 3.
        Dim panel = view.Controls.OfType(Of TableLayoutPanel).Single()
        Dim label = panel.Controls.OfType(Of Label).Single(Function(l) l.Text = caption)
        Dim index = panel.GetRow(label)
        Return (DirectCast(panel.GetControlFromPosition(1, index), TextBox), DirectCast(panel.GetControlFromPosition(3, index), ComboBox))
    End Function

    <Fact>
    Public Sub BudgetUploadRanges_EnteredInTheForm_AreSavedAsSheetNames_AndShownAgain()
        Using host As New Host()
            Dim sheet = BudgetSheet(host, "North", {"6000", 10, 10}, {"4000", 20, 20})

            Dim view = OpenRanges(host)
            ' Accounts picked on the sheet (the detail follows the range's shape), periods typed in.
            Row(view, "Accounts").Address.Focus()
            sheet.Range("A2:A3").Select()
            Row(view, "Periods").Address.Text = "$B$1:$C$1" : Row(view, "Periods").Detail.SelectedItem = "Column Headers"
            ' The button text includes the "&" mnemonic marker.
            view.Controls.OfType(Of Button).Single(Function(b) b.Text = "&Save").PerformClick()

            ' Save closes the form.
            Assert.True(view.FindForm() Is Nothing OrElse view.FindForm().IsDisposed)
            ' The saved name is matched by its ending, so any prefix in front of it does not
            ' matter.
            Assert.Equal("$A$2:$A$3", sheet.Names.Single(Function(n) n.Name.EndsWith("xdifAccountBudgetUpload")).RefersToRange.Address)
            Dim reopened = OpenRanges(host)
            Assert.Equal({"$A$2:$A$3", "Row Headers", "$B$1:$C$1", "Column Headers"},
                         {Row(reopened, "Accounts").Address.Text, Row(reopened, "Accounts").Detail.SelectedItem, Row(reopened, "Periods").Address.Text, Row(reopened, "Periods").Detail.SelectedItem})
            ' The reopened form is closed so it does not stay among Application.OpenForms.
            reopened.FindForm().Close()
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUploadRanges_InvalidRangeOrMissingHeaders_AreRefused()
        Using host As New Host()
            Dim sheet = BudgetSheet(host, "North", {"6000", 10, 10}, {"4000", 20, 20})

            Dim invalid = Assert.Throws(Of InvalidOperationException)(Sub() DefineRanges(host, sheet, "$A$2:$A$3", classes:="not a range"))
            Assert.Equal("Invalid Class Range.", invalid.Message)
            ' The refused settings left no BudgetUpload names on the sheet.
            Assert.DoesNotContain(sheet.Names, Function(n) n.Name.Contains("BudgetUpload"))

            ' Accounts is set without a detail, so no field has Row Headers and validation gives
            ' exactly one error.
            Dim settings As New BudgetUploadSettingsViewModelStrict(host.Application) With {.Accounts = "$A$2:$A$3", .Periods = "$B$1:$C$1", .PeriodDetail = "Column Headers"}
            Dim errors As New ModelState()
            errors.Validate(settings)
            Assert.Equal({"Please ensure there is at least 1 field with a detail of 'Row Headers'."}, errors.Errors.Select(Function(e) e.ErrorMessage))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_OfTwoSheets_PostsTheirBudgets_AndWritesTheSummary()
        Using host As New Host()
            DefineRanges(host, BudgetSheet(host, "North", {"6000", 10, 11}), "$A$2")
            DefineRanges(host, BudgetSheet(host, "South", {"4000", 5, 7}), "$A$2")
            ' Notes has no saved ranges and is not among the sheets Load offers.
            host.Sheet("Notes", {"not a budget"})

            ' BudgetUploadController: the sheets offered, both chosen, the choice saved as names.
            Dim names As New BudgetImportNameManager(host.Application, host.Application.ActiveSheet)
            Dim upload As New BudgetUploadViewModel()
            names.Load(upload)
            Assert.Equal({"North", "South"}, upload.Sheets.Select(Function(s) s.Name).OrderBy(Function(n) n))
            For Each sheet In upload.Sheets
                sheet.Selected = True
            Next
            ' The choice is saved in the workbook, so a fresh view model's Load reads the
            ' selections back.
            names.Save(upload)
            ' The choice is kept in the workbook (an array name) and offered again.
            Dim again As New BudgetUploadViewModel()
            names.Load(again)
            Assert.Equal({"North", "South"}, again.Sheets.Where(Function(s) s.Selected).Select(Function(s) s.Name).OrderBy(Function(n) n))
            Dim uploads As New List(Of BudgetUpload)
            For Each sheet In upload.Sheets.Where(Function(s) s.Selected)
                Dim values As New BudgetUploadSheetValues(host.Application)
                values.Load(sheet.Name, upload.ExcludeHiddenCells)
                ' .Result blocks until the async build finishes. Each sheet has one account and
                ' two periods, so two sheets give 4 uploads.
                uploads.AddRange(Factory.CreateBudgetUploadsAsync(values, CancellationToken.None).Result)
            Next
            Dim service = host.Service()
            ' Custom segments are loaded into CustomSegmentManager's shared state before the
            ' upload.
            Call New CustomSegmentManager(service).LoadBudgetCustomSegments()
            Dim manager As New BudgetUploadManager(service, Nothing, Nothing)
            Dim reports As New Reports()
            ' Progress reports go into the Reports list.
            UploadManagerHelper.SetProgressEvents(manager, reports, CancellationToken.None)
            Dim results = manager.Upload(uploads)
            UploadSummarySheet.NewBudgetPostingSummarySheet(host.Application, results, host.Credential(), Date.Now).Create()

            Assert.Equal(4, uploads.Count)
            ' Each sheet gets a report titled "Processing '<sheet>'".
            Assert.Contains(reports, Function(r) r.Title = "Processing 'South'")
            Assert.Equal(0, results.TotalErrorCount)
            ' Outside OneWorld the budgets carry no subsidiary, so the seeded (subsidiary) one stays.
            Dim budgets = host.Records("Budget").Where(Function(b) Host.Field(b, "internalId") <> "1").ToList()
            Assert.Equal(2, budgets.Count)
            ' Account 6000 resolves to 2 and 4000 to 1. The 4 uploads become 2 records, with one
            ' period amount per month.
            Dim rent = budgets.Single(Function(b) Host.RefId(b, "account") = "2")
            Dim sales = budgets.Single(Function(b) Host.RefId(b, "account") = "1")
            Assert.Equal({"10", "11", "5", "7"}, {Host.Field(rent, "periodAmount1"), Host.Field(rent, "periodAmount2"), Host.Field(sales, "periodAmount1"), Host.Field(sales, "periodAmount2")})
            Dim summary = host.Application.ActiveSheet
            Assert.Equal("Budget Upload Summary", summary.Name)
            ' Rows 14 and 15 of column B list the uploaded sheets.
            Assert.Equal({"North", "South"}, {CStr(summary.Cells(14, 2).Value), CStr(summary.Cells(15, 2).Value)}.OrderBy(Function(n) n))
            ' The formula in row 12, column D links to a page under the server's BaseUrl.
            Assert.Contains(host.Server.BaseUrl & "/app/webservices/syncstatus.nl", CStr(summary.Cells(12, 4).Formula))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_WithACustomSegment_PostsTheSegmentsValue()
        Using host As New Host()
            Dim sheet = BudgetSheet(host, "North", {"6000", 10, 11})
            ' F1 holds the Region value "South", and the segment range below points at it.
            sheet.Range("F1").Value = "South"
            DefineRanges(host, sheet, "$A$2", region:="$F$1")
            Dim values As New BudgetUploadSheetValues(host.Application)
            ' The True argument is passed to Load in the same position as
            ' upload.ExcludeHiddenCells in the two-sheet test.
            values.Load("North", True)

            Dim results = New BudgetUploadManager(host.Service(), Nothing, Nothing).Upload(Factory.CreateBudgetUploads(values))

            Assert.Equal(0, results.TotalErrorCount)
            ' The budget's Region (custom segment field 1) is the seeded value South (custom record 2).
            Dim budget = host.Records("Budget").Single(Function(b) Host.Field(b, "internalId") <> "1")
            ' Exactly one element sits under customFieldList, so the budget carries a single
            ' custom field.
            Dim region = budget.Descendants().Single(Function(e) e.Parent.Name.LocalName = "customFieldList")
            Assert.Equal({"1", "2"}, {region.Attribute("internalId").Value, Host.RefId(region, "value")})
        End Using
    End Sub

    <Fact>
    Public Sub BudgetUpload_CancelledWhileConnecting_WritesNothing()
        Using host As New Host()
            DefineRanges(host, BudgetSheet(host, "North", {"6000", 10, 11}), "$A$2")
            Dim values As New BudgetUploadSheetValues(host.Application)
            values.Load("North", True)
            Dim manager As New BudgetUploadManager(host.Service(), Nothing, Nothing)
            Dim reports As New Reports()
            ' The token is already cancelled when the upload starts.
            UploadManagerHelper.SetProgressEvents(manager, reports, New CancellationToken(True))

            Dim results = manager.Upload(Factory.CreateBudgetUploads(values))

            Assert.Equal(0, results.TotalSuccessCount)
            ' Only the seeded budget remains, so nothing was written.
            Assert.Equal(1, host.Records("Budget").Count)
        End Using
    End Sub

    ''' <summary>The progress the controllers show, kept as it is reported.</summary>
    Private NotInheritable Class Reports
        Inherits List(Of ProgressReport)
        Implements IProgress(Of ProgressReport)

        Public Sub Report(value As ProgressReport) Implements IProgress(Of ProgressReport).Report
            ' The lock keeps the list consistent if reports arrive from more than one thread.
            SyncLock Me
                Add(value)
            End SyncLock
        End Sub
    End Class

End Class
