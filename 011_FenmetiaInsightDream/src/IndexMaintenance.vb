' Lets a user pick a database connection, browse its index keys, each key's values and the ordered
' formulas (add or remove rules with compare strings) attached to a key value, and rebuild the
' nominal or account key tables from those formulas. Selection flows downward through the binding
' sources: a connection change reloads keys, a key change reloads its values and formulas, and a
' value change reloads formulas, with the results grid refreshed at each step while it is shown.
' Every database call builds a fresh data source from the shared Connection field, so that field
' must be set before any refresh. Formula edits are written back whenever the formula row, cell
' edit or position changes and again on closing. Load redirects XDIFMsgBox to the form's thread
' and FormClosing puts the previous thread back, so the two must stay paired.
Option Explicit On

Imports System.Collections.Generic
Imports System.Threading
Imports Fenmetia.Insight.Configuration
Imports System.Windows.Forms

Public Class IndexMaintenance

#Region " Class-level variable(s) "
    ''' <summary>
    ''' Assigned from the current item of ConnectionsBindingSource when its position changes; every
    ''' key, value, formula and ledger data source in this class is built from it.
    ''' </summary>
    Public Connection As Connection
    Private _designWidth As Integer = (Me.Width + 377)
    ''' <summary>
    ''' Toggled by ResultButton; gates every RefreshResults call and is checked again inside
    ''' RefreshResults, which binds an empty list when it is False.
    ''' </summary>
    Private _showingResults As Boolean = False
    ''' <summary>
    ''' Stands in for a real key value on one-to-one keys, both when their formulas are created or
    ''' loaded and when RebuildOneToOneIndex reads them, so all three places must use the same
    ''' constant.
    ''' </summary>
    Private Const ONE2ONEKEYVALUE As String = "_O2O"
    ''' <summary>
    ''' Saved in Load before XDIFMsgBox is pointed at this form's thread, and written back in
    ''' FormClosing.
    ''' </summary>
    Private _prevXDIFMsgBoxThread As Thread
#End Region

#Region " Property Variable(s) "
    Private ReadOnly Property TableOwner() As String
        Get
            If Not Connection.Parameters("TableOwner") Is Nothing Then
                Return Connection.Parameters("TableOwner").DefaultValue
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

    Private Sub IndexMaintenance_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Saved before it is overwritten on the next line; reversing the two would lose the
        ' earlier thread.
        _prevXDIFMsgBoxThread = XDIFMsgBox.ShowOnThread
        XDIFMsgBox.ShowOnThread = Thread.CurrentThread

        ' Shrinks the form so its right edge sits 5 pixels past ResultPanel.Left, hiding the
        ' results panel; the next line records this collapsed size, which ContractWindow returns
        ' to.
        Me.Width = ResultPanel.Left + 5
        Me.MinimumSize = Me.Size
        ' Stays hidden until a rebuild writes progress into it.
        StatusStrip1.Visible = False

        'Create the Formula Action collection
        FormulaActionCollectionBindingSource.DataSource = New FormulaActionCollection()

        'Add a data source to the formula action link cell
        Dim formulaActionColumn As DataGridViewComboBoxColumn = DirectCast(KeyFormulasGridView.Columns(0), DataGridViewComboBoxColumn)
        ' The combo cell stores the Action code of the chosen FormulaActionCollection entry and
        ' shows its Description.
        formulaActionColumn.ValueMember = "Action"
        formulaActionColumn.DisplayMember = "Description"
        ' Mono's combo cell stores the chosen description ("Remove"); its Action code is kept instead.
        AddHandler KeyFormulasGridView.CellValueChanged,
            Sub(s, ev)
                ' Only changes in column 0 of a data row count; header changes (RowIndex -1) and
                ' other columns leave item as Nothing, so no entry can match below.
                Dim item = If(ev.ColumnIndex = 0 AndAlso ev.RowIndex >= 0, TryCast(KeyFormulasGridView.Rows(ev.RowIndex).DataBoundItem, XKeyFormula), Nothing)
                ' Looks for the action whose Description equals what the cell stored; when none
                ' matches, chosen is Nothing and the stored value is left alone.
                Dim chosen = DirectCast(FormulaActionCollectionBindingSource.DataSource, FormulaActionCollection).Find(Function(a) item IsNot Nothing AndAlso a.Description = item.FormulaAction)
                If chosen IsNot Nothing Then item.FormulaAction = chosen.Action
            End Sub

        ' Binds the connection list that drives the rest of the form.
        RefreshConnections()
        KeyGridView.[Select]()

    End Sub

    ''' <summary>
    ''' Exchanges the FormulaNo of two formulas with three updates, parking the first at -1 so the
    ''' stored rows never hold the same number at once; e.g. 3 and 4 become -1 and 3, then 4 and 3.
    ''' If an update throws, later steps are skipped and the earlier ones stay written.
    ''' </summary>
    Private Sub SwapKeyFormulas(ByVal keyFormula1 As XKeyFormula, ByVal keyFormula2 As XKeyFormula)

        Dim keyFormulaNo1 As Integer = keyFormula1.FormulaNo
        Dim keyFormulaNo2 As Integer = keyFormula2.FormulaNo
        Try
            Dim dataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
            keyFormula1.FormulaNo = -1
            dataSource.Update(keyFormula1)
            keyFormula2.FormulaNo = keyFormulaNo1
            dataSource.Update(keyFormula2)
            keyFormula1.FormulaNo = keyFormulaNo2
            dataSource.Update(keyFormula1)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A new instruction needs either key values to attach it to or a one-to-one key, which uses
    ''' the fixed key value instead.
    ''' </summary>
    Private ReadOnly Property AllowAddNewInstruction() As Boolean
        Get
            Return KeyValuesBindingSource.List.Count > 0 OrElse OneToOneCheckbox.Checked
        End Get
    End Property
    Private ReadOnly Property AllowDeleteInstruction() As Boolean
        Get
            Return KeyFormulaBindingSource.List.Count > 0
        End Get
    End Property
    Private ReadOnly Property AllowMoveInstructions() As Boolean
        Get
            Return KeyFormulaBindingSource.List.Count > 1
        End Get
    End Property
    ''' <summary>
    ''' The one-to-one flag may only change for a single selected key that has no values and no
    ''' formulas yet.
    ''' </summary>
    Private ReadOnly Property AllowChangeOneToOne() As Boolean
        Get
            Return KeyGridView.SelectedRows.Count = 1 AndAlso KeyValuesBindingSource.List.Count = 0 AndAlso KeyFormulaBindingSource.List.Count = 0
        End Get
    End Property
    ''' <summary>
    ''' Passing False also switches the link label to "Enable", and RefreshLinkLabel_LinkClicked
    ''' uses that text to choose between creating tables and refreshing keys.
    ''' </summary>
    Private Sub SetButtonsEnabled(ByVal enabled As Boolean)
        ' Each button is enabled only when both the requested state and its own rule allow it.
        NewInstructionButton.Enabled = enabled AndAlso AllowAddNewInstruction
        RebuildButton.Enabled = enabled
        RebuildAllButton.Enabled = enabled
        ResultButton.Enabled = enabled
        SetDeleteUpDownButtonsEnabled(enabled)
        If enabled Then
            RefreshLinkLabel.Text = "Refresh"
        Else
            RefreshLinkLabel.Text = "Enable"
        End If
    End Sub
    Private Sub SetDeleteUpDownButtonsEnabled(ByVal enabled As Boolean)
        DeleteInstructionButton.Enabled = enabled AndAlso AllowDeleteInstruction
        UpInstructionButton.Enabled = enabled AndAlso AllowMoveInstructions
        DownInstructionButton.Enabled = enabled AndAlso AllowMoveInstructions
    End Sub

    Private Sub ResultButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResultButton.Click

        ' Toggles before checking the screen, so on a screen 800 pixels wide or less the flag
        ' still flips to True while the window stays collapsed.
        _showingResults = Not _showingResults
        If _showingResults Then
            If Screen.FromControl(Me).Bounds.Width > 800 Then
                ExpandWindow()
                RefreshResults()
            Else
                XDIFMsgBox.ShowMsg("The results screen is unable to be shown at your current screen resolution. Please change your screen resolution to 1024x768 or above.")
            End If
        Else
            ContractWindow()
        End If
    End Sub


    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub NewInstructionButton_Click(sender As Object, e As EventArgs) Handles NewInstructionButton.Click

        ' Leaves when the current key has no values and is not one-to-one, since the formula would
        ' have no key value to belong to.
        If KeyValuesBindingSource.Count = 0 And CType(KeyBindingSource.Current, XKey).KeyOneToOne <> "Y" Then
            Exit Sub
        End If
        ' Disabled while the row is created so a second click cannot add another one midway.
        OneToOneCheckbox.Enabled = False
        NewInstructionButton.Enabled = False

        ' Numbers run on from the last listed formula; e.g. rows numbered 1, 2 and 5 give 6, and
        ' an empty list starts at 1.
        Dim formulaNo As Integer = 1
        If KeyFormulaBindingSource.Count > 0 Then
            formulaNo = DirectCast(KeyFormulaBindingSource.List(KeyFormulaBindingSource.Count - 1), XKeyFormula).FormulaNo + 1
        End If

        Dim keyValue As DKeyValue
        ' One-to-one keys have no stored key value, so a DKeyValue carrying the constant is made
        ' for the current key.
        If CType(KeyBindingSource.Current, XKey).KeyOneToOne = "Y" Then
            keyValue = New DKeyValue(CType(KeyBindingSource.Current, XKey).KeyName, ONE2ONEKEYVALUE, "")
        Else
            keyValue = CType(KeyValuesBindingSource.Current, DKeyValue)
        End If

        Dim newKeyFormula As XKeyFormula = New XKeyFormula()
        newKeyFormula.KeyName = keyValue.KeyName
        newKeyFormula.KeyValue = keyValue.KeyValue
        newKeyFormula.FormulaNo = formulaNo
        ' New rows default to the "A" action with a placeholder compare string the user is
        ' expected to overwrite.
        newKeyFormula.FormulaAction = "A"
        newKeyFormula.CompareString = "[Enter String]"

        ' The row joins the list before the insert runs; if the insert throws, the error is shown
        ' and the row stays in the list.
        KeyFormulaBindingSource.Add(newKeyFormula)

        'Add to database
        Try
            Dim dataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
            dataSource.Add(newKeyFormula)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
        ' Moving to the new row raises PositionChanged, which saves the current formula through
        ' SaveKeyFormulaData.
        KeyFormulaBindingSource.MoveLast()

        KeyFormulasGridView.Focus()
        'When the current row is changed, you will automatically
        'start to edit
        KeyFormulasGridView.Rows(KeyFormulasGridView.RowCount - 1).Cells(1).Selected = True

        ' Recomputes the delete and move buttons now that the list has grown.
        SetDeleteUpDownButtonsEnabled(True)
        NewInstructionButton.Enabled = AllowAddNewInstruction
    End Sub

    Private Sub RefreshLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles RefreshLinkLabel.LinkClicked
        ' The label text doubles as the mode; after Enable succeeds SetButtonsEnabled sets it to
        ' "Refresh", so the second check below also runs and the same click goes on to discover
        ' and reload keys.
        If RefreshLinkLabel.Text = "Enable" Then
            Dim selectedConnection As Connection = CType(ConnectionsBindingSource.Current, Connection)
            CreateReindexingTables()
            SetButtonsEnabled(True)
        End If
        ' New keys are pulled in first so RefreshKeys lists them.
        If RefreshLinkLabel.Text = "Refresh" Then
            DiscoverNewKeys()
            RefreshKeys()
        End If
    End Sub

    Private Sub UpInstructionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UpInstructionButton.Click

        If KeyFormulaBindingSource.Count = 0 And CType(KeyBindingSource.Current, XKey).KeyOneToOne <> "Y" Then
            Exit Sub
        End If

        ' The first formula has nothing above it to swap with.
        If KeyFormulaBindingSource.IndexOf(KeyFormulaBindingSource.Current) = 0 Then
            Exit Sub
        End If

        Dim formulaSelected As XKeyFormula = CType(KeyFormulaBindingSource.Current, XKeyFormula)
        Dim formulaSelectedIndex As Integer = KeyFormulaBindingSource.IndexOf(KeyFormulaBindingSource.Current)
        ' The formula just above the selected one, which trades numbers with it.
        Dim formulaPrevious As XKeyFormula = CType(KeyFormulaBindingSource.List(formulaSelectedIndex - 1), XKeyFormula)

        SwapKeyFormulas(formulaSelected, formulaPrevious)
        ' Reloads formulas from the database so the list shows the new order; rebinding moves the
        ' position, so the next line follows the moved formula.
        RefreshKeyFormulas()

        KeyFormulaBindingSource.Position = formulaSelectedIndex - 1

    End Sub

    Private Sub DownInstructionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DownInstructionButton.Click
        If KeyFormulaBindingSource.Count = 0 And CType(KeyBindingSource.Current, XKey).KeyOneToOne <> "Y" Then
            Exit Sub
        End If
        ' The last formula has nothing below it to swap with.
        If KeyFormulaBindingSource.IndexOf(KeyFormulaBindingSource.Current) = KeyFormulaBindingSource.List.Count - 1 Then
            Exit Sub
        End If

        Dim formulaSelected As XKeyFormula = CType(KeyFormulaBindingSource.Current, XKeyFormula)
        Dim formulaSelectedIndex As Integer = KeyFormulaBindingSource.IndexOf(KeyFormulaBindingSource.Current)
        ' Holds the formula just below the selected one, despite the variable name.
        Dim formulaPrevious As XKeyFormula = CType(KeyFormulaBindingSource.List(formulaSelectedIndex + 1), XKeyFormula)

        SwapKeyFormulas(formulaSelected, formulaPrevious)
        RefreshKeyFormulas()

        ' Keeps the moved formula selected after the reload.
        KeyFormulaBindingSource.Position = formulaSelectedIndex + 1
    End Sub

    Private Sub RebuildButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RebuildButton.Click

        ' Leaves only when the key has no values, is not one-to-one and is not part of a multi-row
        ' selection.
        If KeyValuesBindingSource.Count = 0 And KeyGridView.SelectedRows.Count <= 1 And CType(KeyBindingSource.Current, XKey).KeyOneToOne <> "Y" Then
            Exit Sub
        End If

        Dim rebuildMsg As String = ""
        If KeyGridView.SelectedRows.Count > 1 Then
            rebuildMsg = "Do you wish to rebuild the selected indexes?"
        Else
            ' A single-key rebuild names the key from the first cell of the selected row.
            rebuildMsg = String.Format("Do you wish to rebuild {0}?", "'" + KeyGridView.SelectedRows.Item(0).Cells(0).Value.ToString() + "'")
        End If

        If MessageBox.Show(rebuildMsg, AppSettingshelpers.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

            Me.Cursor = Cursors.WaitCursor

            Dim selectedKeys As XKeyCollection = New XKeyCollection
            ' Each row is inserted at the front, so the collection holds the rows in reverse of
            ' the order SelectedRows yields them.
            For Each row As DataGridViewRow In KeyGridView.SelectedRows
                selectedKeys.Insert(0, CType(row.DataBoundItem, XKey))
            Next
            RebuildIndexes(selectedKeys)
            ' A rebuild can change the key's values, which AllowChangeOneToOne depends on.
            OneToOneCheckbox.Enabled = AllowChangeOneToOne
            If _showingResults Then
                RefreshResults()
            End If
        End If
        ' Runs whether or not the user confirmed, so the cursor is always restored.
        Me.Cursor = Cursors.Arrow
        StatusStrip1.Text = ""
    End Sub

    Private Sub DeleteInstructionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteInstructionButton.Click

        If KeyValuesBindingSource.Count = 0 And CType(KeyBindingSource.Current, XKey).KeyOneToOne <> "Y" Then
            Exit Sub
        End If
        If KeyFormulaBindingSource.Current Is Nothing Then
            Exit Sub
        End If

        DeleteInstructionButton.Enabled = False
        Dim formula As Object = KeyFormulaBindingSource.Current
        ' When the last row is being deleted, the position moves up first so a valid row stays
        ' current after removal; this move also saves that row through PositionChanged.
        If KeyFormulasGridView.CurrentRow.Index = KeyFormulasGridView.RowCount - 1 Then
            KeyFormulaBindingSource.MovePrevious()
        End If
        Try
            Dim dataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
            ' The database delete runs first; the row leaves the list only when that delete
            ' succeeds.
            dataSource.Delete(CType(formula, XKeyFormula))
            KeyFormulaBindingSource.Remove(formula)
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        SetDeleteUpDownButtonsEnabled(True)
        ' Deleting the last formula of a key may allow its one-to-one flag to change again.
        OneToOneCheckbox.Enabled = AllowChangeOneToOne
    End Sub

    ''' <summary>
    ''' Mono's BindingSource raises PositionChanged once with no current item while a list is
    ''' being bound (Position -1 over a non-empty list); .NET raises it once the item is current.
    ''' </summary>
    Private Shared Function BindingPending(source As Object) As Boolean
        ' Returns False for an empty list (Position -1, Count 0), so handlers still run and clear
        ' their dependent grids.
        Dim bindingSource = DirectCast(source, BindingSource)
        Return bindingSource.Position < 0 AndAlso bindingSource.Count > 0
    End Function

    Private Sub ConnectionsBindingSource_PositionChanged(sender As Object, e As EventArgs) Handles ConnectionsBindingSource.PositionChanged
        ' No connection is current: Mono also raises the event so while the form is made.
        If ConnectionsBindingSource.Position < 0 Then Return

        ' Set before RefreshKeys, whose data source is built from it.
        Connection = CType(ConnectionsBindingSource.Current, Connection)

        RefreshKeys()

        'Refresh the key values for the key
        Dim keyName As New XKey()
        ' With no current key a default XKey is kept, and RefreshKeyValues binds an empty list
        ' when its name is null or empty.
        If Not KeyBindingSource.Current Is Nothing Then keyName = CType(KeyBindingSource.Current, XKey)
        RefreshKeyValues(keyName.KeyName)

        'Refresh the results based on the key, key value, and update criteria
        If _showingResults Then RefreshResults()

    End Sub
    Private Sub KeysBindingSource_PositionChanged(sender As Object, e As EventArgs) Handles KeyBindingSource.PositionChanged
        If BindingPending(sender) Then Return
        Dim keyName As New XKey()
        If Not KeyBindingSource.Current Is Nothing Then keyName = CType(KeyBindingSource.Current, XKey)
        ' Redraws the key grid after the current row changes.
        KeyGridView.Refresh()

        'Refresh the key values for the key
        RefreshKeyValues(keyName.KeyName)

        'Refresh the key formulas for the key value
        RefreshKeyFormulas()
        ' Setting Checked raises CheckedChanged, which writes only when the checkbox and the key's
        ' flag differ; here they match, so nothing is saved.
        OneToOneCheckbox.Checked = keyName.KeyOneToOne = "Y"

        'Refresh the results based on the key, key value, and update criteria
        If _showingResults Then RefreshResults()
    End Sub

    Private Sub KeyValuesBindingSource_PositionChanged(sender As Object, e As EventArgs) Handles KeyValuesBindingSource.PositionChanged
        If BindingPending(sender) Then Return
        ' Formulas belong to the current key value, so a value change reloads them.
        RefreshKeyFormulas()
        If _showingResults Then
            RefreshResults()
        End If
    End Sub

    Private Sub KeyFormulaBindingSource_PositionChanged(sender As Object, e As EventArgs) Handles KeyFormulaBindingSource.PositionChanged
        If BindingPending(sender) Then Return
        ' Saves whichever formula is now current.
        SetDeleteUpDownButtonsEnabled(True)
        SaveKeyFormulaData()
    End Sub

    Private Sub RefreshKeyFormulas()
        ' Every path that cannot load formulas binds an empty collection, so the grid never keeps
        ' the previous key's rows.
        If KeyBindingSource.Count > 0 Then
            If KeyValuesBindingSource.Count > 0 OrElse CType(KeyBindingSource.Current, XKey).KeyOneToOne = "Y" Then
                Dim keyValue As DKeyValue
                If CType(KeyBindingSource.Current, XKey).KeyOneToOne = "Y" Then
                    keyValue = New DKeyValue(CType(KeyBindingSource.Current, XKey).KeyName, ONE2ONEKEYVALUE, "")
                Else
                    keyValue = CType(KeyValuesBindingSource.Current, DKeyValue)
                End If
                Try
                    Dim keyFormulaDataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
                    ' A one-to-one key loads by the constant key value, any other key by its
                    ' current value.
                    KeyFormulaBindingSource.DataSource = keyFormulaDataSource.GetCollectionByKeyName(keyValue.KeyName, keyValue.KeyValue)
                Catch ex As Exception
                    ' A failed load still empties the grid before the error is shown.
                    KeyFormulaBindingSource.DataSource = New XKeyFormulaCollection
                    XDIFMsgBox.ShowEx(ex)
                End Try
            Else
                KeyFormulaBindingSource.DataSource = New XKeyFormulaCollection
            End If
        Else
            KeyFormulaBindingSource.DataSource = New XKeyFormulaCollection
        End If
        ' Button states are recomputed for the list just bound, including when it is empty.
        SetDeleteUpDownButtonsEnabled(True)
    End Sub

    Private Sub SaveKeyFormulaData()
        ' Called from several grid and binding events, so it leaves when no row or cell value
        ' exists yet.
        If KeyFormulasGridView.CurrentRow Is Nothing Then
            Exit Sub
        End If

        If KeyFormulasGridView.CurrentCell.Value Is Nothing Then
            Exit Sub
        End If

        ' Pushes the in-progress cell edit into the bound XKeyFormula and ends the binding edit
        ' before the object is written, so the update carries the latest typed value.
        KeyFormulasGridView.CommitEdit(DataGridViewDataErrorContexts.Commit)
        KeyFormulaBindingSource.EndEdit()

        'Add to database
        Try
            Dim dataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
            ' Writes the current formula even when nothing changed.
            dataSource.Update(CType(KeyFormulaBindingSource.Current, XKeyFormula))
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub

    Private Sub RefreshResults()

        Dim keys As XKey = CType(KeyBindingSource.Current, XKey)
        ' May be Nothing when there are no key values; it is only used inside the check below.
        Dim values As DKeyValue = CType(KeyValuesBindingSource.Current, DKeyValue)
        If KeyValuesBindingSource.Count > 0 AndAlso _showingResults Then

            ' Column 0 is relabelled and rebound for the ledger: "N" shows nominals and "C" shows
            ' accounts; any other ledger leaves the column and the grid's data unchanged.
            Select Case (keys.KeyLedger)
                Case "N"
                    'headers
                    ResultGridView.Columns(0).HeaderText = "Nominal"
                    ResultGridView.Columns(0).DataPropertyName = "NOMINAL"
            End Select

            Select Case (keys.KeyLedger)
                Case "C"
                    'headers
                    ResultGridView.Columns(0).HeaderText = "Account"
                    ResultGridView.Columns(0).DataPropertyName = "ACCOUNT"
            End Select

            'Get the data

            Try
                Select Case (keys.KeyLedger)
                    Case "N"
                        Dim dataSource As DNomKeyDataSource = New DNomKeyDataSource(Connection)
                        ResultGridView.DataSource = dataSource.GetCollectionByKeyName(values.KeyName, values.KeyValue)
                    Case "C"
                        Dim dataSource As DAcctKeyDataSource = New DAcctKeyDataSource(Connection)
                        ResultGridView.DataSource = dataSource.GetCollectionByKeyName(values.KeyName, values.KeyValue)
                End Select

            Catch ex As Exception
                ' A failed load binds an empty nominal collection whatever the ledger.
                ResultGridView.DataSource = New DNomKeyCollection
                XDIFMsgBox.ShowEx(ex)
            End Try
        Else
            ResultGridView.DataSource = New DNomKeyCollection
        End If
    End Sub

    Private Sub RefreshKeyValues(KeyName As String)

        'Refresh the key values for the key
        Try
            ' A null or empty name binds an empty list instead of querying.
            If Not String.IsNullOrEmpty(KeyName) Then
                Dim keyValues As DKeyValueDataSource = New DKeyValueDataSource(Connection)
                KeyValuesBindingSource.DataSource = keyValues.GetCollectionByKeyName(KeyName)
            Else
                KeyValuesBindingSource.DataSource = New DKeyValueCollection
            End If
        Catch ex As Exception
            KeyValuesBindingSource.DataSource = New DKeyValueCollection
            XDIFMsgBox.ShowEx(ex)
        End Try
        ' Whether a new instruction is allowed depends on the list just bound.
        NewInstructionButton.Enabled = AllowAddNewInstruction
    End Sub

    Private Sub RefreshConnections()
        ConnectionsBindingSource.DataSource = ConnectionManager.Connections
        ConnectionsComboBox.DisplayMember = "Description"
        ConnectionsComboBox.ValueMember = "ConnectionNo"
        ' Owner draw hands item painting to ConnectionsComboBox_DrawItem.
        ConnectionsComboBox.DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    Private Sub ConnectionsComboBox_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles ConnectionsComboBox.DrawItem

        e.DrawBackground()
        ' Index is -1 when there is no item to paint, so only the background is drawn.
        If e.Index < 0 Then Exit Sub

        Dim conn As Connection = CType(ConnectionsComboBox.Items(e.Index), Connection)

        Dim ConnectionNo As Integer = conn.ConnectionNo
        Dim Desc As String = conn.Description

        ' The connection number fills the first 22 pixels and the description the rest; e.g. for a
        ' 200-pixel item the description starts at x 23 and is 178 wide.
        Dim r1 As Rectangle = e.Bounds
        r1.Width = 22
        Using sb1 As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(ConnectionNo.ToString, e.Font, sb1, r1)
        End Using

        Dim r2 As Rectangle = e.Bounds
        r2.X = r1.Width + 1
        r2.Width = e.Bounds.Width - r1.Width
        Using sb As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(Desc, e.Font, sb, r2)
        End Using

    End Sub
    Private Sub RefreshKeys()

        Try
            Dim keyNameDataSource As XKeyDataSource = New XKeyDataSource(Connection)
            ' Called before and after binding so the Allow checks, which read the key, value and
            ' formula lists, are evaluated again for the newly bound keys.
            SetButtonsEnabled(True)
            KeyBindingSource.DataSource = keyNameDataSource.GetCollection
            OneToOneCheckbox.Enabled = AllowChangeOneToOne
            RefreshLinkLabel.Enabled = True
            SetButtonsEnabled(True)

        Catch ex As Exception
            ' On failure the grid is emptied and buttons are disabled, which also sets the link
            ' label to "Enable" so the user can create the tables.
            KeyBindingSource.DataSource = New XKeyCollection
            OneToOneCheckbox.Enabled = False
            SetButtonsEnabled(False)
            RefreshLinkLabel.Enabled = True
            ' A SqlException is wrapped with a message saying index maintenance is not configured;
            ' other errors are shown as they are.
            If TypeOf ex Is System.Data.SqlClient.SqlException Then
                XDIFMsgBox.ShowEx(New InsightException("Index maintenance is not configured. Contact Solution 7 for more information.", ex))
            Else
                XDIFMsgBox.ShowEx(ex)
            End If
        End Try

    End Sub

    Private Sub RebuildIndexes(ByVal keys As XKeyCollection)

        ' The bar steps once per key; a single-key rebuild also steps once per key value.
        Dim rebuildKeyProgress As ToolStripProgressBar = Me.RebuildProgressBar
        rebuildKeyProgress.Value = 0
        rebuildKeyProgress.Step = 1
        rebuildKeyProgress.Minimum = 0
        rebuildKeyProgress.Maximum = keys.Count

        Dim keyFormulaDataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
        Dim nomKeysDataSource As DNomKeyDataSource = New DNomKeyDataSource(Connection)
        Dim acctKeysDataSource As DAcctKeyDataSource = New DAcctKeyDataSource(Connection)
        ' Example: one key with 4 values gives a maximum of 1 + 4 = 5, with one step for the key
        ' and one per value.
        Dim updateItemsTotal As Boolean = keys.Count = 1

        'clear the progress label
        ProgressStatusLabel.Text = ""

        Dim keyValueDataSource As DKeyValueDataSource = New DKeyValueDataSource(Connection)

        'disable the form
        Me.Enabled = False
        For Each key As XKey In keys
            Try
                'increment the progress bar for the key
                RebuildProgressBar.PerformStep()

                If key.KeyOneToOne = "Y" Then

                    'rebuild the one to one index
                    RebuildOneToOneIndex(key, keyFormulaDataSource, nomKeysDataSource, acctKeysDataSource)

                    ' A one-to-one rebuild rewrites the key's value rows, so the value list is
                    ' reloaded when that key is the one shown.
                    If key.KeyName = CType(KeyBindingSource.Current, XKey).KeyName Then
                        RefreshKeyValues(key.KeyName)
                    End If
                Else
                    'get the items for the key
                    Dim keyvalues As DKeyValueCollection = keyValueDataSource.GetCollectionByKeyName(key.KeyName)
                    If updateItemsTotal Then RebuildProgressBar.Maximum += keyvalues.Count

                    'save the total count and escape e.g. no formulas
                    If keyFormulaDataSource.GetCountByKeyName(key.KeyName) = 0 Then
                        ProgressStatusLabel.Text = "Skipping Index: " & key.KeyName & " as no formulas are defined."
                        StatusStrip1.Visible = True
                        StatusStrip1.Refresh()
                    Else
                        'loop through each key and rebuild the index
                        For Each keyvalue As DKeyValue In keyvalues
                            Try
                                RebuildIndex(key, keyvalue.KeyValue, keyFormulaDataSource, nomKeysDataSource, acctKeysDataSource)
                            Catch ex As Exception
                                XDIFMsgBox.ShowEx(New Exception("Rebuild failed on Index '" & keyvalue.KeyName & "'.", ex))
                                Exit For
                            End Try
                            If updateItemsTotal Then RebuildProgressBar.PerformStep()
                        Next
                    End If
                End If
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
                Exit For
            End Try
        Next
        ProgressStatusLabel.Text = "Rebuild Indexes Complete."
        'reenable the form
        Me.Enabled = True
        ' Lets the completion message paint and stay on screen for 100 ms before the status strip
        ' is hidden.
        Application.DoEvents()
        Thread.Sleep(100)
        StatusStrip1.Visible = False
    End Sub
    ''' <summary>
    ''' Rebuilds a one-to-one key: when formulas exist, it clears the key's value rows and ledger
    ''' rows, applies each formula in turn, then adds value rows back from the rebuilt ledger table.
    ''' With no formulas nothing is touched.
    ''' </summary>
    Private Sub RebuildOneToOneIndex(ByVal key As XKey, ByVal keyFormulaDataSource As XKeyFormulaDataSource, ByVal nomKeysDataSource As DNomKeyDataSource, ByVal acctKeysDataSource As DAcctKeyDataSource)

        Dim formulas As XKeyFormulaCollection = keyFormulaDataSource.GetCollectionByKeyName(key.KeyName, ONE2ONEKEYVALUE)

        If formulas.Count > 0 Then

            'create a datasource
            Dim keyValueDataSource As DKeyValueDataSource = New DKeyValueDataSource(Connection)

            'remove the one to one item from the key value table
            keyValueDataSource.DeleteByKeyName(key.KeyName)

            'remove the one to one data from the nom/acct key table
            Select Case (key.KeyLedger)
                Case "N"
                    nomKeysDataSource.DeleteByKeyName(key.KeyName)
                Case "C"
                    acctKeysDataSource.DeleteByKeyName(key.KeyName)
            End Select

            'add the new one to one data back into the nom/acct key tables
            Dim compareString As String
            ' Formulas are applied in list order, so a later "R" removes rows an earlier "A"
            ' added.
            For Each formula As XKeyFormula In formulas
                ProgressStatusLabel.Text = "Rebuilding Index: " & key.KeyName
                StatusStrip1.Visible = True
                Application.DoEvents()

                compareString = formula.CompareString

                'FB 16248 - 23/11/2007 - replace asterisk with percentage sign
                compareString = compareString.Replace("*", "%")
                compareString = compareString.Replace("?", "_")

                ' Actions other than "A" and "R", and ledgers other than "N" and "C", change
                ' nothing.
                Select Case (formula.FormulaAction)
                    Case "A"
                        Select Case (key.KeyLedger)
                            Case "N"
                                nomKeysDataSource.InsertByKeyName(key.KeyName, compareString)
                            Case "C"
                                acctKeysDataSource.InsertByKeyName(key.KeyName, compareString)
                        End Select
                    Case "R"
                        Select Case (key.KeyLedger)
                            Case "N"
                                nomKeysDataSource.DeleteByKeyName(key.KeyName, compareString)
                            Case "C"
                                acctKeysDataSource.DeleteByKeyName(key.KeyName, compareString)
                        End Select
                End Select
            Next

            'Add in the new one to one item in the key name table
            Select Case (key.KeyLedger)
                Case "N"
                    keyValueDataSource.InsertByNomKey(key.KeyName)
                Case "C"
                    keyValueDataSource.InsertByAcctKey(key.KeyName)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds one key value: when it has formulas, that value's ledger rows are cleared, then
    ''' each formula in order adds ("A") or removes ("R") rows matching its compare string. Other
    ''' key values of the key are left as they are.
    ''' </summary>
    Private Sub RebuildIndex(ByVal key As XKey, ByVal keyValue As String, ByVal keyFormulaDataSource As XKeyFormulaDataSource, ByVal nomKeysDataSource As DNomKeyDataSource, ByVal acctKeysDataSource As DAcctKeyDataSource)

        Dim formulas As XKeyFormulaCollection = keyFormulaDataSource.GetCollectionByKeyName(key.KeyName, keyValue)
        If formulas.Count > 0 Then

            'remove the existing data
            Select Case (key.KeyLedger)
                Case "N"
                    nomKeysDataSource.DeleteByKeyName(key.KeyName, keyValue)
                Case "C"
                    acctKeysDataSource.DeleteByKeyName(key.KeyName, keyValue)
            End Select

            For Each formula As XKeyFormula In formulas
                ProgressStatusLabel.Text = "Rebuilding Index: " & key.KeyName & " Item: " & keyValue
                StatusStrip1.Visible = True
                Application.DoEvents()

                Dim compareString As String = formula.CompareString

                'FB 16248 - 23/11/2007 - replace asterisk with percentage sign
                compareString = compareString.Replace("*", "%")
                compareString = compareString.Replace("?", "_")

                Select Case (formula.FormulaAction)
                    Case "A"
                        Select Case (key.KeyLedger)
                            Case "N"
                                nomKeysDataSource.InsertByKeyName(key.KeyName, keyValue, compareString)
                            Case "C"
                                acctKeysDataSource.InsertByKeyName(key.KeyName, keyValue, compareString)
                        End Select
                    Case "R"
                        Select Case (key.KeyLedger)
                            Case "N"
                                nomKeysDataSource.DeleteByKeyName(key.KeyName, keyValue, compareString)
                            Case "C"
                                acctKeysDataSource.DeleteByKeyName(key.KeyName, keyValue, compareString)
                        End Select
                End Select
            Next
        End If
    End Sub
    Private Sub CreateReindexingTables()
        Try
            ' The key table is created before the formula table; if the first call throws, the
            ' second is skipped and one wrapped error is shown.
            Dim X_KEYDataSrc As XKeyDataSource = New XKeyDataSource(Connection)
            X_KEYDataSrc.CreateTable()
            Dim X_KEY_FORMULADataSrc As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
            X_KEY_FORMULADataSrc.CreateTable()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(New Exception("Enable index maintenance failed.  This could be because you do not have persmission for the selected database or the database is not supported.", ex))
        End Try
    End Sub
    Private Sub DiscoverNewKeys()

        Try

            Dim X_KEY_DataSource As XKeyDataSource = New XKeyDataSource(Connection)
            ' First copies in keys newly found in the source, then looks for stored keys no longer
            ' present there.
            X_KEY_DataSource.InsertFromMKeys()

            Dim deletedItems As XKeyCollection = X_KEY_DataSource.GetItemsNotInMKeys()

            If deletedItems.Count > 0 Then

                'Get the deleted items text string
                Dim deletedItemsText As String = String.Empty
                For Each item As XKey In deletedItems
                    deletedItemsText += item.KeyName & ", "
                Next
                deletedItemsText = deletedItemsText.Trim(" "c, ","c)

                'Delete the formula data where there are no matching keys in the M_KEY table in the source DB
                Dim X_KEY_FORMULADataSource As XKeyFormulaDataSource = New XKeyFormulaDataSource(Connection)
                ' Formulas of vanished keys are removed before the keys themselves.
                For Each item As XKey In deletedItems
                    X_KEY_FORMULADataSource.DeleteByKeyName(item.KeyName)
                Next

                'Delete the key data where it is not in the M_KEY table in the source DB
                X_KEY_DataSource.DeleteItemsNotInMKeys()

            End If
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub
    Private Sub KeyFormulasGridView_RowLeave(ByVal sender As Object, ByVal e As EventArgs) Handles KeyFormulasGridView.RowLeave
        ' Saves the formula row being left before another row becomes current.
        SaveKeyFormulaData()
    End Sub

    Private Sub RebuildIndexes_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saves any pending formula edit, then gives XDIFMsgBox back the thread saved in Load.
        SaveKeyFormulaData()
        XDIFMsgBox.ShowOnThread = _prevXDIFMsgBoxThread
    End Sub

    Private Sub OneToOneCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles OneToOneCheckbox.CheckedChanged
        'store OneToOne variable
        Dim currentKey As XKey = CType(KeyBindingSource.Current, XKey)
        ' Writes only when the checkbox disagrees with the stored flag; e.g. "Y" with the box
        ' cleared saves "N". A flag holding neither "Y" nor "N" is never updated here.
        If currentKey IsNot Nothing AndAlso ((currentKey.KeyOneToOne = "Y" And Not OneToOneCheckbox.Checked) OrElse (currentKey.KeyOneToOne = "N" And OneToOneCheckbox.Checked)) Then
            Dim keyNameDataSource As XKeyDataSource = New XKeyDataSource(Connection)
            currentKey.KeyOneToOne = IIf(OneToOneCheckbox.Checked, "Y", "N").ToString
            keyNameDataSource.Update(currentKey)

            'refresh the key formulas for the key value
            RefreshKeyFormulas()
        End If
        NewInstructionButton.Enabled = AllowAddNewInstruction
    End Sub

    Private Sub ResultGridView_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles ResultGridView.DataBindingComplete
        ' Pluralises the count: 1 gives "Results: 1 row", 0 or 2 gives "rows".
        ResultsLabel.Text = String.Format("Results: {0} row{1}", ResultGridView.RowCount, IIf(ResultGridView.RowCount = 1, "", "s"))
    End Sub
    ' Mono raises DataBindingComplete only when a grid is bound, not when its binding source takes a
    ' new list; the source's DataSourceChanged comes once the grid holds the new rows.
    Private Sub KeyGridView_DataBindingComplete(sender As Object, e As EventArgs) Handles KeyGridView.DataBindingComplete, KeyBindingSource.DataSourceChanged
        IndicesLabel.Text = String.Format("Indices: {0} row{1}", KeyGridView.RowCount, IIf(KeyGridView.RowCount = 1, "", "s"))
    End Sub
    Private Sub KeyValuesGridView_DataBindingComplete(sender As Object, e As EventArgs) Handles KeyValuesGridView.DataBindingComplete, KeyValuesBindingSource.DataSourceChanged
        KeyValuesLabel.Text = String.Format("Items: {0} row{1}", KeyValuesGridView.RowCount, IIf(KeyValuesGridView.RowCount = 1, "", "s"))
    End Sub

    Private Sub GridView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles KeyFormulasGridView.DataError, KeyValuesGridView.DataError, KeyGridView.DataError, ResultGridView.DataError
        ' IndexOutOfRangeException from the grids is silenced; every other data error is shown.
        If Not TypeOf e.Exception Is IndexOutOfRangeException Then
            XDIFMsgBox.ShowEx(e.Exception)
        End If
    End Sub
    Private Sub KeysGridView_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles KeyGridView.SelectionChanged
        ' Keeps the current key inside the selection; if it is not among the selected rows, the
        ' position moves to the first selected row.
        If KeyGridView.SelectedRows.Count > 0 Then
            Dim matchedTo As Boolean = False
            For Each r As DataGridViewRow In KeyGridView.SelectedRows
                If CType(KeyBindingSource.Current, XKey).KeyName = CType(r.DataBoundItem, XKey).KeyName Then
                    matchedTo = True
                    Exit For
                End If
            Next
            If Not matchedTo Then
                Dim rows As System.Collections.IList = KeyGridView.SelectedRows
                KeyBindingSource.Position = KeyGridView.Rows.IndexOf(CType(rows.Item(0), DataGridViewRow))
                ' The rows are marked selected again after the position change.
                For Each r As DataGridViewRow In rows
                    r.Selected = True
                Next
            End If
        End If
        OneToOneCheckbox.Enabled = AllowChangeOneToOne
    End Sub
    Private Sub ExpandWindow()
        ResultButton.Text = "Results <<"
        ' Widens the form by the panel's width; hiding and showing the grid around the refresh
        ' forces it to repaint at its new size.
        Me.Width += ResultPanel.Width
        ResultGridView.Visible = False
        ResultPanel.Refresh()
        ResultGridView.Visible = True
    End Sub

    Private Sub ContractWindow()
        ResultButton.Text = "Results >>"
        ' Returns to the collapsed width recorded as MinimumSize in Load.
        Me.Width = Me.MinimumSize.Width
    End Sub

    Private Sub RebuildAllButton_Click(sender As Object, e As EventArgs) Handles RebuildAllButton.Click

        Dim rebuildMsg As String = "Do you wish to rebuild all indexes?"
        If MessageBox.Show(rebuildMsg, AppSettingshelpers.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

            Me.Cursor = Cursors.WaitCursor

            Dim allKeys As XKeyCollection = New XKeyCollection()
            ' Every grid row is inserted at the front, so keys are rebuilt in reverse grid order.
            For Each row As DataGridViewRow In KeyGridView.Rows
                allKeys.Insert(0, CType(row.DataBoundItem, XKey))
            Next
            RebuildIndexes(allKeys)

            OneToOneCheckbox.Enabled = AllowChangeOneToOne
            If _showingResults Then
                RefreshResults()
            End If
        End If
        Me.Cursor = Cursors.Arrow
        StatusStrip1.Text = ""
    End Sub

    ''' <summary>
    ''' Jumps between rows whose first-column text starts with the typed character, ignoring case
    ''' and staying in the current column. With matches at rows 2, 5 and 9: from row 0 it moves to
    ''' 2, from 5 to 9, and from 9 it wraps to 2; with no match the row stays put.
    ''' </summary>
    Private Sub KeyGridView_KeyPress(sender As Object, e As KeyPressEventArgs) Handles KeyFormulasGridView.KeyPress, KeyValuesGridView.KeyPress, KeyGridView.KeyPress, ResultGridView.KeyPress
        Dim gridView As DataGridView = DirectCast(sender, DataGridView)
        Dim searchedKey As String = e.KeyChar.ToString()
        Dim indexes As List(Of Integer) = New List(Of Integer)

        Dim row As DataGridViewRow

        For Each row In gridView.Rows
            If row.Cells(0).FormattedValue.ToString().ToUpper.StartsWith(searchedKey.ToUpper) Then
                indexes.Add(row.Index)
            End If
        Next

        For Each rowIndex As Integer In indexes
            Dim currentRowIndex As Integer = gridView.CurrentRow.Index
            ' At or past the last match, the search wraps to the first match.
            If currentRowIndex >= indexes(indexes.Count - 1) Then
                gridView.CurrentCell = gridView(gridView.CurrentCell.ColumnIndex, indexes(0))
            ElseIf currentRowIndex = rowIndex Then
                ' On a match, the next match is taken and the loop stops.
                gridView.CurrentCell = gridView(gridView.CurrentCell.ColumnIndex, indexes(indexes.IndexOf(rowIndex) + 1))
                Exit For
            ElseIf currentRowIndex < indexes(0) Then
                gridView.CurrentCell = gridView(gridView.CurrentCell.ColumnIndex, rowIndex)
            End If
        Next
    End Sub

    Private Sub KeyFormulasGridView_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles KeyFormulasGridView.CellEndEdit
        ' Recomputes the delete and move buttons and saves the edited formula once a cell edit
        ' ends.
        SetDeleteUpDownButtonsEnabled(True)
        SaveKeyFormulaData()
    End Sub
End Class
