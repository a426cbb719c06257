Imports System.Reflection
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' A list's columns, sort order and filters edited in the query editor, over the shipped data
''' model; what lands in the sheet.
''' </summary>
<Collection("AddIn")>
Public Class QueryEditorTests

    Private ReadOnly _sheet As IWorksheet

    ''' <summary>
    ''' Each test starts at the same point: the add-in is activated, B2 of a new sheet is selected
    ''' and the Customers vertical list has been pressed. The list's arguments dialog is therefore
    ''' already open when a test body runs, which the filter test relies on when it looks the dialog
    ''' up.
    ''' </summary>
    Public Sub New()
        AddIn.ActivateBehindTheLicenceCheck()
        _sheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        _sheet.Range("B2").Select()
        AddIn.PressMenuButton("VerticalListDynamicMenu", "Customers")
    End Sub

    ''' <summary>
    ''' Reads the cells one at a time, so an empty cell gives Nothing in its place. The assertions
    ''' expect B2, C2, B3, C3 and so on.
    ''' </summary>
    Private Function Values(address As String) As Object()
        Return _sheet.Range(address).Cells.Cast(Of IRange)().Select(Function(c) c.Value).ToArray()
    End Function

    ''' <summary>
    ''' Single fails the test if the form has no grid of type T or more than one.
    ''' </summary>
    Private Shared Function Grid(Of T As QueryDataGridView)(form As Form) As T
        Return AllControls(form).OfType(Of T)().Single()
    End Function

    ''' <summary>
    ''' Recursive and depth-first: each control comes before its own children, so nested grids and
    ''' trees are found too.
    ''' </summary>
    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>Drops a column of the editor's tree on a grid, as a drag from the tree does.</summary>
    Private Shared Sub DropFromTree(form As Form, column As String, target As QueryDataGridView)
        ' Takes the tree's first root node and the column child whose text matches exactly; a
        ' missing or repeated column name throws.
        Dim node = AllControls(form).OfType(Of TreeView)().Single().Nodes(0).Nodes.OfType(Of ColumnTreeNode)().Single(Function(n) n.Text = column)
        ' The drag payload's path holds one table, the column's parent.
        Dim path As New List(Of Configuration.IDBTable) From {CType(node.Parent, TableTreeNode).Table}
        Dim data As New System.Windows.Forms.DataObject(New Configuration.SelectItem(CType(node.Column, Configuration.DBColumn), path))
        ' No drag-over happened, so the hover index is set to the grid's default before the drop.
        target.MouseOverIndex = QueryDataGridView.DEFAULT_INDEX
        ' OnDragDrop is non-public, so it is reached by reflection, with key state 0, point (0, 0)
        ' and Copy both allowed and chosen.
        Invoke(target, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Private Shared Sub Invoke(target As Object, method As String, ParamArray args As Object())
        ' Overloads are matched on each argument's runtime type, so a Nothing argument or a type
        ' that differs from the parameter's leaves no method to invoke.
        target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(target, args)
    End Sub

    <Fact>
    Public Sub Edit_columns_removes_a_column_adds_one_from_the_model_and_reverses_the_order()
        ' The list is first filled at B2 for North; B3 is then selected so that Edit Columns acts
        ' on that list.
        AddIn.PressOK("North")
        _sheet.Range("B3").Select()
        ' One callback answers every form the guard sees. A sort dialog is set to descending and
        ' confirmed. Any other form is the query editor: it deletes the second column (balance),
        ' drops region from the tree and double-clicks the first sort row, which opens the sort
        ' dialog nested inside this callback. It then accepts the editor.
        Using guard As New DialogGuard(act:=Sub(f)
                                                If TypeOf f Is EditSortItemDialog Then
                                                    CType(f, EditSortItemDialog).DescendingRadioButton.Checked = True
                                                    CType(f, EditSortItemDialog).OKButton.PerformClick()
                                                    Return
                                                End If
                                                Dim columns = Grid(Of SelectDataGridView)(f)
                                                columns.CurrentCell = columns.Rows(1).Cells(0)
                                                f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Delete").PerformClick()
                                                DropFromTree(f, "region", columns)
                                                Invoke(Grid(Of SortDataGridView)(f), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
                                                CType(f, Form).AcceptButton.PerformClick()
                                            End Sub)
            MenuItems.XDIFMenuEditColumnsActiveList()
            Assert.Equal({": Query Editor - Customers", "EditSortItemDialog: Sort"}, guard.Closed.Take(2))
        End Using

        ' Columns are now name and region. The descending sort puts Gamma Inc before Alpha Ltd,
        ' both North, and row 5 stays empty.
        Assert.Equal({"name", "region", "Gamma Inc", "North", "Alpha Ltd", "North", Nothing, Nothing}, Values("B2:C5"))
    End Sub

    <Fact>
    Public Sub A_filter_added_in_the_query_editor_asks_for_its_value_and_filters_the_new_list()
        Dim dialog = Application.OpenForms.OfType(Of ArgumentsDialog)().Single()
        ' The query editor button is awaited with the message loop running, rather than pressed
        ' straight away.
        Assert.True(AddIn.RunMessageLoopUntil(Function() dialog.QueryEditorButton.Enabled))
        ' Every form except the arguments dialog is answered, so that dialog stays open to take
        ' the filter's value afterwards.
        Using guard As New DialogGuard(Function(f) Not TypeOf f Is ArgumentsDialog,
                                       Sub(f)
                                           If TypeOf f Is EditFilterItemDialog Then
                                               ' Only the operator is chosen; the value is asked
                                               ' for by the arguments dialog as a new box.
                                               CType(f, EditFilterItemDialog).GreaterThanRadioButton.Checked = True
                                               CType(f, EditFilterItemDialog).OKButton.PerformClick()
                                               Return
                                           End If
                                           DropFromTree(f, "balance", Grid(Of FilterDataGridView)(f))
                                           Invoke(Grid(Of FilterDataGridView)(f), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
                                           CType(f, Form).AcceptButton.PerformClick()
                                       End Sub)
            ' Clicked as the user does: the button takes the focus first.
            dialog.QueryEditorButton.Focus()
            dialog.QueryEditorButton.PerformClick()
            Assert.Equal({": Query Editor - Customers", "EditFilterItemDialog: Filter"}, guard.Closed.Take(2))
        End Using
        ' valueTextbox00 holds the region, so the new filter's value is in valueTextbox01.
        Dim filterBox = dialog.Controls.Find("valueTextbox01", True).Single()
        filterBox.Focus()
        filterBox.Text = "500"

        AddIn.PressOK("North")

        ' North's customers are Alpha Ltd at 1200.5 and Gamma Inc at 310. The filter balance > 500
        ' keeps only Alpha, leaving row 4 empty.
        Assert.Equal({"name", "balance", "Alpha Ltd", 1200.5, Nothing, Nothing}, Values("B2:C4"))
    End Sub

End Class
