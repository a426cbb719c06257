Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Picks the tables of one connection for a new data model, its name and the file to write.
    ''' </summary>
    Friend Class BuildModelView
        Inherits ExtendedUserControl
        Implements IBuildModelView

        ''' <summary>
        ''' Raised by Build only once a table, a path and a model name are all given; the controller
        ''' writes the model.
        ''' </summary>
        Public Event BuildAndClose(sender As Object, e As BuildModelEventArgs) Implements IBuildModelView.BuildAndClose
        Public Event Cancel(sender As Object, e As EventArgs) Implements IBuildModelView.Cancel

        ''' <summary>
        ''' DropDownList lets the user pick only the connection numbers that InitialiseView listed.
        ''' </summary>
        Private ReadOnly _connectionComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        ''' <summary>
        ''' CheckOnClick ticks or unticks a table with a single click.
        ''' </summary>
        Private ReadOnly _tablesListBox As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
        Private ReadOnly _modelNameTextBox As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly _outputPathTextBox As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly _browseButton As New Button With {.Text = "...", .Width = 30}
        Private ReadOnly _openCheckBox As New CheckBox With {.Text = "Open the model when built", .AutoSize = True}
        Private ReadOnly _buildButton As New Button With {.Text = "Build"}
        Private ReadOnly _cancelButton As New Button With {.Text = "Cancel"}
        Private _viewModel As ITablesViewModel

        Public Sub New()
            ' The columns hold label, field and browse button; row 1, the table list, gets the
            ' spare height.
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 6, .Padding = New Padding(6)}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.Controls.Add(New Label With {.Text = "Connection", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
            layout.Controls.Add(_connectionComboBox, 1, 0)
            layout.Controls.Add(_tablesListBox, 0, 1)
            layout.SetColumnSpan(_tablesListBox, 3)
            layout.Controls.Add(New Label With {.Text = "Model name", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 2)
            layout.Controls.Add(_modelNameTextBox, 1, 2)
            layout.Controls.Add(New Label With {.Text = "Output file", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 3)
            layout.Controls.Add(_outputPathTextBox, 1, 3)
            layout.Controls.Add(_browseButton, 2, 3)
            layout.Controls.Add(_openCheckBox, 1, 4)
            Dim buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill, .AutoSize = True}
            buttons.Controls.AddRange({_cancelButton, _buildButton})
            layout.Controls.Add(buttons, 0, 5)
            layout.SetColumnSpan(buttons, 3)
            Controls.Add(layout)
            Size = New Size(420, 420)

            AddHandler _connectionComboBox.SelectedIndexChanged, AddressOf ConnectionChanged
            AddHandler _browseButton.Click, AddressOf Browse
            AddHandler _buildButton.Click, AddressOf Build
            ' Cancel only raises the event; closing the form is left to whoever handles it.
            AddHandler _cancelButton.Click, Sub(s, e) RaiseEvent Cancel(Me, e)
        End Sub

        Public Sub InitialiseView(viewModel As ITablesViewModel) Implements IDataView(Of ITablesViewModel).InitialiseView
            _viewModel = viewModel
            ' Cleared first so that a second call does not list the connections twice.
            _connectionComboBox.Items.Clear()
            For Each connectionNo In viewModel.ConnectionNumbers
                _connectionComboBox.Items.Add(connectionNo)
            Next
            ' Selecting index 0 raises SelectedIndexChanged, which loads the first connection's
            ' tables. With no connections nothing is selected and the list stays empty.
            If _connectionComboBox.Items.Count > 0 Then _connectionComboBox.SelectedIndex = 0
        End Sub

        Public Sub RefreshView() Implements IDataView(Of ITablesViewModel).RefreshView
            ' Reloads the tables and model name of the selected connection, dropping any ticks.
            ConnectionChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub ClosingView() Implements IDataView(Of ITablesViewModel).ClosingView
        End Sub

        Private Sub ConnectionChanged(sender As Object, e As EventArgs)
            ' Cleared first, so the previous connection's tables never remain, even when loading
            ' fails.
            _tablesListBox.Items.Clear()
            If _connectionComboBox.SelectedItem Is Nothing Then Return
            ' The items are the Integer connection numbers that InitialiseView added.
            Dim connectionNo = CInt(_connectionComboBox.SelectedItem)
            ' The name suggested for this connection replaces any name already typed.
            _modelNameTextBox.Text = _viewModel.GetModelName(connectionNo)
            Try
                For Each table In _viewModel.GetTables(connectionNo)
                    _tablesListBox.Items.Add(New TableItem(table))
                Next
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
        End Sub

        Private Sub Browse(sender As Object, e As EventArgs)
            ' The save dialog starts at the path already typed.
            Using dialog As New SaveFileDialog With {.Filter = "Model files (*.xdfx)|*.xdfx|All files (*.*)|*.*", .FileName = _outputPathTextBox.Text}
                ' Cancel keeps the path as it was.
                If dialog.ShowDialog(Me) = DialogResult.OK Then _outputPathTextBox.Text = dialog.FileName
            End Using
        End Sub

        Private Sub Build(sender As Object, e As EventArgs)
            ' The ticked items in list order, taken as the DBTables they wrap.
            Dim tables = _tablesListBox.CheckedItems.Cast(Of TableItem).Select(Function(item) item.Table).ToList()
            ' The checks run in this order and only the first failing one is reported; no event is
            ' raised then.
            If tables.Count = 0 Then
                XDIFMsgBox.ShowMsg("Select at least one table.")
            ElseIf String.IsNullOrWhiteSpace(_outputPathTextBox.Text) Then
                XDIFMsgBox.ShowMsg("Enter the file to write the model to.")
            ElseIf String.IsNullOrWhiteSpace(_modelNameTextBox.Text) Then
                XDIFMsgBox.ShowMsg("Enter a name for the model.")
            Else
                ' The model name is trimmed, the path is passed as typed, and the check box
                ' becomes OpenOutput.
                RaiseEvent BuildAndClose(Me, New BuildModelEventArgs(tables, _outputPathTextBox.Text, _modelNameTextBox.Text.Trim(), _openCheckBox.Checked))
            End If
        End Sub

        ''' <summary>
        ''' Wraps a DBTable so the list shows a readable name while keeping the table itself.
        ''' </summary>
        Private Class TableItem
            Public Sub New(table As DBTable)
                Me.Table = table
            End Sub

            Public ReadOnly Property Table As DBTable

            Public Overrides Function ToString() As String
                ' The alias when it has one, otherwise the name.
                Return If(String.IsNullOrEmpty(Table.Alias), Table.Name, Table.Alias)
            End Function
        End Class

    End Class
End Namespace
