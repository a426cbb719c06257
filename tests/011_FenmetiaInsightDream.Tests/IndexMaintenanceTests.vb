Imports System.Reflection

''' <summary>
''' Index maintenance: indexes found in the accounting system, instructions that add and remove
''' nominals from an index item, and the rebuild that applies them to the index links.
''' </summary>
<Collection("Dream")>
Public Class IndexMaintenanceTests

    Public Sub New()
        TestSetup.LoadConfiguration()
        Dim app = TestSetup.Application
        app.Workbooks.Add()
        ' Clears the instructions, indexes, nominal links and COSTCTR items. It then links nominal
        ' 5000 of company 01 to REGION/NORTH, so the rebuild has an old link to replace.
        TestSetup.Sql("DELETE FROM dream.X_KEYFORMULA; DELETE FROM dream.X_KEY; DELETE FROM dream.D_NOMKEYS; DELETE FROM dream.D_KEYVALUES WHERE KEYNAME = 'COSTCTR'; " &
                      "INSERT INTO dream.D_NOMKEYS VALUES ('01', '5000', 'REGION', 'NORTH')")
    End Sub

    Private Shared Sub ClickRefresh(form As IndexMaintenance)
        ' The click handler is private, so it is called by reflection with the label's first link,
        ' as a click would pass it.
        form.GetType().GetMethod("RefreshLinkLabel_LinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(form, {form.RefreshLinkLabel, New LinkLabelLinkClickedEventArgs(form.RefreshLinkLabel.Links(0))})
    End Sub

    ''' <summary>Clicks the grid's row whose item fits.</summary>
    Private Shared Sub SelectItem(grid As DataGridView, predicate As Func(Of Object, Boolean))
        ' Setting CurrentCell selects the first row whose bound item fits, which makes that item
        ' current for the form. First throws if no row fits.
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(row) predicate(row.DataBoundItem)).Cells(0)
    End Sub

    ''' <summary>Adds an instruction to the selected item, picks its action in the grid's list and types its text.</summary>
    Private Shared Sub AddInstruction(form As IndexMaintenance, action As String, text As String)
        ' The new instruction is appended as the grid's last row, which the steps below edit.
        form.NewInstructionButton.PerformClick()
        Dim grid = form.KeyFormulasGridView
        grid.CurrentCell = grid.Rows(grid.RowCount - 1).Cells(0)
        ' BeginEdit(True) creates the editing control; for the action column that is a ComboBox.
        grid.BeginEdit(True)
        Dim list = DirectCast(grid.EditingControl, ComboBox)
        ' FindStringExact gives -1 when no entry matches, which leaves no action chosen.
        list.SelectedIndex = list.FindStringExact(action)
        ' EndEdit commits the action to the row before the text column is edited.
        grid.EndEdit()
        grid.CurrentCell = grid.Rows(grid.RowCount - 1).Cells(1)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    <Fact>
    Public Sub Instructions_RebuildTheIndexItem_FromTheNominals()
        Dim keys As New List(Of String), labels As New List(Of String)
        ' The form's steps are registered first and run when the command below opens the form.
        ' They refresh, choose REGION/NORTH, add the instructions, rebuild and close.
        TestSetup.WhenOpen(Of IndexMaintenance)(
            Sub(form)
                ClickRefresh(form)
                keys.AddRange(form.KeyBindingSource.List.Cast(Of XKey)().Select(Function(k) k.KeyName))
                SelectItem(form.KeyGridView, Function(k) DirectCast(k, XKey).KeyName = "REGION")
                labels.AddRange({form.IndicesLabel.Text, form.KeyValuesLabel.Text})
                SelectItem(form.KeyValuesGridView, Function(v) DirectCast(v, DKeyValue).KeyValue = "NORTH")
                AddInstruction(form, "Add", "4*")
                AddInstruction(form, "Remove", "4010")
                ' Rebuild asks a question titled with the product name. The answer Yes is
                ' registered before the click that shows it.
                TestSetup.WhenOpen(AppSettingshelpers.ProductName, Sub(box) TestSetup.Press(box, "Yes"))
                form.RebuildButton.PerformClick()
                ' Closing the form lets the command return.
                form.CloseButton.PerformClick()
            End Sub)

        MenuItems.IndexMaintenanceButton_Command()

        Assert.Empty(TestSetup.Messages())
        ' Only the current indexes ('C') of the accounting system are taken in.
        Assert.Equal({"CLIENTS", "COSTCTR", "REGION"}, keys)
        ' Selecting REGION shows the three indexes and its two items.
        Assert.Equal({"Indices: 3 rows", "Items: 2 rows"}, labels)
        ' The instructions are stored with actions A and R, in the order they were added.
        Assert.Equal({"A 4*", "R 4010"}, TestSetup.Sql("SELECT FORMULAACTION || ' ' || COMPARESTRING FROM dream.X_KEYFORMULA WHERE KEYNAME = 'REGION' ORDER BY FORMULANO").Select(Function(r) CStr(r(0))))
        ' Company 01's nominals starting 4, but 4010; the old link of 5000 is replaced.
        Assert.Equal({"4000", "4020"}, TestSetup.Sql("SELECT NOMINAL FROM dream.D_NOMKEYS WHERE KEYNAME = 'REGION' AND KEYVALUE = 'NORTH' ORDER BY NOMINAL").Select(Function(r) CStr(r(0))))
    End Sub

    ''' <summary>Makes the index one-to-one in the form, gives it the instructions and rebuilds it.</summary>
    Private Shared Sub RebuildOneToOne(keyName As String, ParamArray instructions() As (Action As String, Text As String))
        TestSetup.WhenOpen(Of IndexMaintenance)(
            Sub(form)
                ClickRefresh(form)
                SelectItem(form.KeyGridView, Function(k) DirectCast(k, XKey).KeyName = keyName)
                ' One-to-one makes each matched nominal an item of its own, named by the nominal.
                form.OneToOneCheckbox.Checked = True
                For Each instruction In instructions
                    AddInstruction(form, instruction.Action, instruction.Text)
                Next
                TestSetup.WhenOpen(AppSettingshelpers.ProductName, Sub(box) TestSetup.Press(box, "Yes"))
                form.RebuildButton.PerformClick()
                form.CloseButton.PerformClick()
            End Sub)

        MenuItems.IndexMaintenanceButton_Command()
    End Sub

    <Fact>
    Public Sub OneToOneIndex_MakesAnItemOfEachMatchedNominal()
        ' "5*" matches the nominals 5000 and 5010, so each becomes a COSTCTR item titled with the
        ' nominal's name.
        RebuildOneToOne("COSTCTR", ("Add", "5*"))

        Assert.Empty(TestSetup.Messages())
        Assert.Equal({"5000|Cost of sales North", "5010|Cost of sales South"},
                     TestSetup.Sql("SELECT KEYVALUE, TITLE FROM dream.D_KEYVALUES WHERE KEYNAME = 'COSTCTR' ORDER BY KEYVALUE").Select(Function(r) r(0) & "|" & r(1)))
        Assert.Equal({"5000|5000", "5010|5010"},
                     TestSetup.Sql("SELECT NOMINAL, KEYVALUE FROM dream.D_NOMKEYS WHERE KEYNAME = 'COSTCTR' ORDER BY NOMINAL").Select(Function(r) r(0) & "|" & r(1)))
    End Sub

    <Fact>
    Public Sub OneToOneAccountIndex_RemoveTakesAwayTheMatchedAccounts()
        ' Add every account, then remove those starting with B. ALP001 and GAM001 remain.
        RebuildOneToOne("CLIENTS", ("Add", "*"), ("Remove", "B*"))

        Assert.Empty(TestSetup.Messages())
        ' An account index is written to D_ACCTKEYS rather than D_NOMKEYS.
        Assert.Equal({"ALP001|ALP001", "GAM001|GAM001"},
                     TestSetup.Sql("SELECT ACCOUNT, KEYVALUE FROM dream.D_ACCTKEYS WHERE KEYNAME = 'CLIENTS' ORDER BY ACCOUNT").Select(Function(r) r(0) & "|" & r(1)))
    End Sub

End Class
