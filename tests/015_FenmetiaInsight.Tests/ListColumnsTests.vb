Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The shipped Customers list inserted through the arguments dialog and edited from its
''' right-click menu; what lands in the sheet.
''' </summary>
<Collection("AddIn")>
Public Class ListColumnsTests

    Private ReadOnly _sheet As IWorksheet

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets a new workbook with B2 selected as
    ''' the list's anchor.
    ''' </summary>
    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        _sheet.Range("B2").Select()
    End Sub

    ''' <summary>
    ''' Enumerable.Range(2, 3) yields rows 2, 3 and 4, so Column("B") reads B2, B3 and B4.
    ''' </summary>
    Private Function Column(cell As String) As Object()
        Return Enumerable.Range(2, 3).Select(Function(row) _sheet.Range(cell & row).Value).ToArray()
    End Function

    <Fact>
    Public Sub A_new_list_s_parameter_box_starts_at_the_configured_default_value()
        ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))

        ' The default is shown in quotes, as formula text for a string.
        Assert.Equal("""North""", Application.OpenForms.OfType(Of ArgumentsDialog)().Single().Controls.Find("valueTextbox00", True).Single().Text)
        AddIn.PressOK()
        Assert.Equal({"name", "Alpha Ltd", "Gamma Inc"}, Column("B"))
    End Sub

    <Fact>
    Public Sub The_options_of_a_list_in_the_sheet_rebuild_it_without_its_header_row()
        ListAndTableFunctions.InsertList(New DataList(_sheet.Range("B2"), ListManager.Lists("Customers"), XDIFObjectType.VerticalList))
        AddIn.PressOK()
        ' Selecting B3, a cell inside the list, makes that list the one the Options command edits.
        _sheet.Range("B3").Select()

        ' The right-click menu's Options: column headers switched off, OK.
        Using options As New DialogGuard(act:=Sub(f)
                                                  ' The dialog's PropertyGrid holds the options
                                                  ' object; headers are switched off there, then the
                                                  ' OK button among the form's child controls is
                                                  ' pressed.
                                                  CType(f.Controls.OfType(Of PropertyGrid)().Single().SelectedObject, ArgumentsDialogOptions).ShowColumnHeaders = False
                                                  f.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.OfType(Of Button)()).Single(Function(b) b.Text = "OK").PerformClick()
                                              End Sub)
            MenuItems.XDIFMenuEditOptionsActiveList()
            Assert.Equal({": HeaderRowList Options"}, options.Closed)
        End Using

        ' Without the header row the rows move up one: B2 holds "Alpha Ltd", B3 "Gamma Inc", B4 is
        ' empty, and C2 holds Alpha's balance 1200.5.
        Assert.Equal({"Alpha Ltd", "Gamma Inc", Nothing}, Column("B"))
        Assert.Equal(1200.5, CDbl(_sheet.Range("C2").Value))
    End Sub

End Class
