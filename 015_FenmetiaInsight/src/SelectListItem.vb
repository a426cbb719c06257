Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Lets the user pick one value from a lookup: the rows of a table (the connections), or the
    ''' rows a parameter's lookup query returns. The first column is the value; SelectedValue holds
    ''' it after OK, and names the row selected when the form opens.
    ''' </summary>
    Friend Class SelectListItem
        Inherits Form

        ''' <summary>
        ''' The grid is read-only and allows one full-row selection with no added rows. So the
        ''' current row is the only choice that OnFormClosing reads, and Fill spreads the columns
        ''' across the form's width.
        ''' </summary>
        Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ''' <summary>
        ''' Set only by the request constructor; OnLoad runs it when no table was given.
        ''' </summary>
        Private ReadOnly _request As ExecuteLookupRequest
        Private _table As Data.DataTable

        ''' <summary>
        ''' Both public constructors chain to the private one for the layout, then keep just their
        ''' own data source.
        ''' </summary>
        Public Sub New(table As Data.DataTable)
            Me.New()
            _table = table
        End Sub

        Public Sub New(request As ExecuteLookupRequest)
            Me.New()
            _request = request
        End Sub

        Private Sub New()
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            ' A right-to-left flow lays controls out from the right edge, so Cancel, added first,
            ' sits rightmost with OK to its left.
            buttons.Controls.AddRange({cancelButton, okButton})
            ' The Fill grid is added before the bottom-docked panel. WinForms docks controls from
            ' the back of the z-order, so the panel takes the bottom strip first and the grid
            ' fills the rest.
            Controls.Add(_grid)
            Controls.Add(buttons)
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            ShowInTaskbar = False
            ' Manual placement lets ShowForm centre the form on the point it is given.
            StartPosition = FormStartPosition.Manual
            ClientSize = New Size(360, 320)
            Text = "Select an item"
            ' Double-clicking a data row closes with OK, as the button does. A header double-click
            ' has RowIndex -1 and is ignored.
            AddHandler _grid.CellDoubleClick, Sub(s, e)
                                                  If e.RowIndex >= 0 Then DialogResult = DialogResult.OK
                                              End Sub
        End Sub

        Friend Property InsightStudioMode As Boolean
        Friend Property Model As DBModel
        ''' <summary>
        ''' Before the form opens, this names the row to preselect. After OK, it holds the first
        ''' cell of the current row as text.
        ''' </summary>
        Friend Property SelectedValue As String

        Protected Overrides Sub OnLoad(e As EventArgs)
            ' A table given to the constructor wins. Only otherwise is the lookup request run
            ' through the data engine, on each load.
            If _table Is Nothing AndAlso _request IsNot Nothing Then
                _table = Globals.DataEngine.GetDataTable(_request)
            End If
            _grid.DataSource = _table
            ' The first column's text is compared ignoring case, and only the first match is
            ' selected; for example, SelectedValue "north" selects the row "North". With no match,
            ' no columns or an empty SelectedValue, the grid's default current row stays.
            If _table IsNot Nothing AndAlso _table.Columns.Count > 0 AndAlso Not String.IsNullOrEmpty(SelectedValue) Then
                For Each row As DataGridViewRow In _grid.Rows
                    If String.Equals(Convert.ToString(row.Cells(0).Value), SelectedValue, StringComparison.OrdinalIgnoreCase) Then
                        row.Selected = True
                        ' Moving CurrentCell also moves CurrentRow, which is the row OnFormClosing
                        ' reads.
                        _grid.CurrentCell = row.Cells(0)
                        Exit For
                    End If
                Next
            End If
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only OK with a current row changes SelectedValue. Cancel, or a grid without rows,
            ' keeps the value the form opened with.
            If DialogResult = DialogResult.OK AndAlso _grid.CurrentRow IsNot Nothing Then
                SelectedValue = Convert.ToString(_grid.CurrentRow.Cells(0).Value)
            End If
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' Asks for the value of a parameter from its lookup, at (x, y) in front of the window
        ''' ownerHandle; returnValue is the value picked.
        ''' </summary>
        Friend Shared Function ShowForm(parameter As Parameter, xdifObject As XDIFObjectBase, userValues As IEnumerable(Of Object),
                                        ByRef returnValue As String, x As Integer, y As Integer, ownerHandle As IntPtr) As DialogResult
            ' The user's values become Excel arguments, which both pick the connection and go to
            ' the lookup query.
            Dim args = ExcelProviders.Application.CreateArgumentCollection(userValues)
            Dim connection = ConnectionManager.GetConnection(xdifObject, args)
            Using picker As New SelectListItem(New ExecuteLookupRequest(parameter.Lookup, args, connection))
                picker.Text = parameter.DisplayName
                ' This centres the form on (x, y); for example, a form 380 wide at x 500 gets Left
                ' 310.
                picker.Left = x - picker.Width \ 2
                picker.Top = y - picker.Height \ 2
                ' The incoming returnValue preselects its row, and it is written back only when
                ' the result is OK.
                picker.SelectedValue = returnValue
                Dim result = picker.ShowDialog(New NativeWindowOwner(ownerHandle))
                If result = DialogResult.OK Then returnValue = picker.SelectedValue
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Wraps a raw window handle as an IWin32Window so that ShowDialog can make that window the
        ''' dialog's owner.
        ''' </summary>
        Private Class NativeWindowOwner
            Implements IWin32Window

            Public Sub New(handle As IntPtr)
                Me.Handle = handle
            End Sub

            Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
        End Class

    End Class
End Namespace
