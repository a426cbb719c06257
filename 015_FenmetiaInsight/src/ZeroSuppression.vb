' Provides a panel for editing zero-suppression settings over a live Excel workbook: a suppression
' range, an exclude range, and a numbered list of trigger ranges with refresh and trigger
' switches. InitialiseView records the user's active cell and selection, then fills the text boxes
' and trigger list from the view model. While the panel is open, range text is evaluated against
' the application and selected in the sheet as a preview, and sheet selection changes are written
' back into the focused text box. OK validates the text, turns it into ranges, restores the
' original selection and raises SaveAndClose. Cancel restores the selection and raises Cancel.
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Friend Class ZeroSuppression
    Inherits ExtendedUserControl
    Implements IDataView(Of ISuppressionViewModel)

    ''' <summary>
    ''' Raised only by OKButton_Click after validation passes. The args carry the evaluated ranges,
    ''' the trigger list and the two checkbox states.
    ''' </summary>
    Public Event SaveAndClose(sender As Object, e As SaveSuppressionEventArgs)
    Public Event Cancel(sender As Object, e As EventArgs)

    ''' <summary>
    ''' These three fields are captured in InitialiseView. The active cell and the initial selection
    ''' are what SelectActiveRange puts back, with the selection preferred. _currentSelection starts
    ''' as the same object as _initialSelection and is replaced when the user changes the sheet
    ''' selection.
    ''' </summary>
    Private _activeCell As IRange = Nothing
    Private _initialSelection As IRange = Nothing
    Private _currentSelection As IRange = Nothing
    Private _viewModel As ISuppressionViewModel

    Public ReadOnly Property ViewModel() As ISuppressionViewModel
        Get
            Return _viewModel
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub SeparateRowsCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        EnableGroupBox(DirectCast(sender, CheckBox))
    End Sub

    Public Sub LoadSuppression(viewModel As ISuppressionViewModel)
        ' Both addresses are absolute A1 addresses without a sheet name. An unset range in the
        ' view model shows as an empty box.
        ZeroSuppressionTextBox.Text = If(viewModel.SuppressionRange Is Nothing, "", viewModel.SuppressionRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing))

        ExcludeRangeTextBox.Text = If(viewModel.ExcludeRange Is Nothing, "", viewModel.ExcludeRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing))
    End Sub

    Private Sub EnableGroupBox(checkbox As CheckBox)
        ' A checked box disables the suppression range input and its picker button, and an
        ' unchecked box enables them.
        Dim disableGroupBox = checkbox.Checked
        ZeroSuppressionTextBox.Enabled = Not disableGroupBox
        RefEditButtonControl1.Enabled = Not disableGroupBox
    End Sub


    Friend Sub Suppression_Activated(sender As Object, e As EventArgs)
        If Not ZeroSuppressionTextBox.Focused Then
            ZeroSuppressionTextBox.Focus()
        End If
    End Sub

    Friend Sub Suppression_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Sets message boxes back to the background UI thread once the form closes.
        ' Suppression_Load points them at this control's thread while it is open.
        XDIFMsgBox.ShowOnThread = BackgroundUIAppContext.BackgroundUIThread
    End Sub

    Private Shared Function TrySelectRange(target As IRange) As Boolean
        Try
            target.Select()
            Return True
        Catch ex As COMException When ex.ErrorCode = -2146827284
            Dim targetRangeAddress = $"{target.Worksheet.Name}!{target.Address(True, True, xlReferenceStyle.xlA1, False, Nothing)}"
            Trace.WriteLine($"Error selecting the range '{targetRangeAddress}' - " & ex.Message, "Error")
            Return False
        End Try
    End Function

    Private Sub RefEditClick(textbox As TextBox)
        Dim address = GetRange(textbox)
        If address IsNot Nothing Then
            TrySelectRange(address)
        End If
    End Sub

    Private Function GetRange(associatedTextbox As TextBox) As IRange
        Dim result As IRange = Nothing
        Dim app As IApplication = ExcelProviders.Application


        ' Screen updating is forced on for the interactive prompt and restored to its original
        ' value afterwards, so a caller that had it off gets it back off.
        Dim originalScreenUpdating = app.ScreenUpdating
        If Not originalScreenUpdating Then
            app.ScreenUpdating = True
        End If
        ParentForm.Opacity = 0
        Dim initialRange = associatedTextbox.Text
        ' An empty box seeds the prompt with the current worksheet selection. For example, with
        ' C3:D4 selected the prompt opens on $C$3:$D$4.
        If String.IsNullOrWhiteSpace(initialRange) AndAlso TypeOf app.Selection Is IRange Then
            initialRange = DirectCast(app.Selection, IRange).Address(True, True, xlReferenceStyle.xlA1, False, Nothing)
        End If
        result = RangeInputBox.RangeInputBox(app, ResourceHelper.GetString("InsightStrings", "Select_A_Range"), initialRange, True, "Select_Range_Current_Sheet")
        ' A cancelled prompt returns Nothing, which leaves the text box unchanged.
        If result IsNot Nothing Then associatedTextbox.Text = result.Address(True, True, xlReferenceStyle.xlA1, False, Nothing)

        ParentForm.Opacity = 100

        app.ScreenUpdating = originalScreenUpdating

        Return result

    End Function

    Private Sub SelectActiveRange()
        ' The whole original selection wins over the single active cell. If neither was captured,
        ' nothing is selected.
        If _initialSelection IsNot Nothing Then
            _initialSelection.Select()
        ElseIf _activeCell IsNot Nothing Then
            _activeCell.Select()
        End If
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        If ValidateTextboxes() Then
            ' These addresses carry no sheet name because External is False, so Evaluate resolves
            ' them against the active sheet. The sheet the panel was opened on is activated first,
            ' so they stay on it when the user has moved to another sheet. Exclude text that does
            ' not evaluate to a range is passed on as Nothing.
            _activeCell?.Worksheet.Activate()
            Dim selectedSuppressionRange As IRange = TryCast(ExcelProviders.Application.Evaluate(ZeroSuppressionTextBox.Text), IRange)
            Dim selectedExcludeRange As IRange = TryCast(ExcelProviders.Application.Evaluate(ExcludeRangeTextBox.Text), IRange)
            ' The ranges are evaluated before SelectActiveRange runs, and the original selection
            ' is restored before SaveAndClose subscribers run.
            Dim eventArgs As New SaveSuppressionEventArgs(selectedSuppressionRange, selectedExcludeRange, GetSuppressionTriggers(), WorkbookRefreshCheckBox.Checked, TriggerCheckBox.Checked)
            SelectActiveRange()
            RaiseEvent SaveAndClose(Me, eventArgs)
        End If

    End Sub

    Private Sub CancelButton_Click(sender As System.Object, e As EventArgs) Handles Cancel_Button.Click
        SelectActiveRange()
        RaiseEvent Cancel(Me, e)
    End Sub

    Private Function ValidateTextboxes() As Boolean
        ' An empty box passes. Non-empty text must evaluate to a range, so "B2:D9" passes, while
        ' text that Evaluate cannot turn into a range shows the message and blocks OK. The exclude
        ' box is not checked here.
        Dim selectedRange As IRange = TryCast(ExcelProviders.Application.Evaluate(ZeroSuppressionTextBox.Text), IRange)
        If Not String.IsNullOrEmpty(ZeroSuppressionTextBox.Text) AndAlso selectedRange Is Nothing Then
            XDIFMsgBox.ShowMsg("Please provide a valid range for Zero Suppression")
            Return False
        End If
        Return True
    End Function

    ' Clears any RefEdit textboxes.
    Private Sub ClearRangesButton_Click(sender As System.Object, e As System.EventArgs)
        ClearTextboxes(Me)
        SelectActiveRange()
    End Sub

    ' Recursively clears the content of all RefEdit textboxes.
    Private Sub ClearTextboxes(control As Control)
        ' Walks the whole control tree and blanks every TextBox at any depth, whatever its role.
        For Each cont As Control In control.Controls
            If TypeOf (cont) Is TextBox Then
                DirectCast(cont, TextBox).Text = String.Empty
            End If
            If cont.HasChildren Then
                ClearTextboxes(cont)
            End If
        Next
    End Sub

#Region "SuppressionTriggers"

    Private Sub LoadSuppressionTriggers(viewModel As ISuppressionViewModel)
        WorkbookRefreshCheckBox.Checked = viewModel.SuppressionOnRefresh
        TriggerCheckBox.Checked = viewModel.SuppressionOnTriggers

        Dim count As Integer = 0
        ' Rows are numbered from 1 in view-model order, so three trigger ranges become rows "1",
        ' "2" and "3" with their absolute addresses.
        For Each triggerRange As IRange In viewModel.TriggerRanges
            count = count + 1
            Dim listViewItem As New ListViewItem({count.ToString, triggerRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing)})
            TriggerListView.Items.Add(listViewItem)
        Next

        ResizeListView()
        ' Runs after the checkboxes are set, so the buttons and list match the loaded
        ' SuppressionOnTriggers value.
        EnableTriggers()
    End Sub

    Private Sub ResizeListView()
        Dim no As ColumnHeaderAutoResizeStyle = ColumnHeaderAutoResizeStyle.HeaderSize
        Dim cells As ColumnHeaderAutoResizeStyle = ColumnHeaderAutoResizeStyle.HeaderSize

        ' The number column is sized to its header. The address column is sized to its content
        ' only when rows exist, because an empty list has no content to measure.
        TriggerListView.AutoResizeColumn(0, no)

        If TriggerListView.Items.Count > 0 Then
            cells = ColumnHeaderAutoResizeStyle.ColumnContent
        End If

        TriggerListView.AutoResizeColumn(1, cells)


    End Sub

    Private Function GetSuppressionTriggers() As ICollection(Of IRange)
        Dim result As New List(Of IRange)

        For Each listViewItem As ListViewItem In TriggerListView.Items
            Dim rangeText As String = listViewItem.SubItems.Item(1).Text
            ' Each row's address text is evaluated again at save time, against the active sheet.
            ' Rows whose text no longer yields a range are dropped without notice.
            Dim triggerRange As IRange = TryCast(ExcelProviders.Application.Evaluate(rangeText), IRange)
            If triggerRange IsNot Nothing Then
                result.Add(triggerRange)
            End If
        Next

        Return result
    End Function

    Private Sub AddTriggerButton_Click(sender As Object, e As EventArgs) Handles AddTriggerButton.Click
        ParentForm.Opacity = 0

        Dim count As Integer = TriggerListView.Items.Count
        Dim item As ListViewItem

        Dim values(1) As String

        ' The new row takes the next number. With two rows present it is labelled "3".
        values(0) = (count + 1).ToString
        Dim initialRange = ExcelProviders.Application.InputBox(ResourceHelper.GetString("InsightStrings", "Select_A_Range"), "")

        ' A Boolean result is treated as a cancelled prompt and adds nothing. Any other result is
        ' cast to a range.
        If TypeOf initialRange IsNot Boolean Then
            values(1) = DirectCast(initialRange, IRange).Address(True, True, xlReferenceStyle.xlA1, False, Nothing)
            item = New ListViewItem(values)
            TriggerListView.Items.Add(item)
            ResizeListView()
        End If

        ParentForm.Opacity = 100
    End Sub

    Private Sub EditTriggerButton_Click(sender As Object, e As EventArgs) Handles EditTriggerButton.Click
        Dim selectedItems As ListView.SelectedListViewItemCollection = TriggerListView.SelectedItems
        If selectedItems.Count > 0 Then
            ParentForm.Opacity = 0

            For Each item As ListViewItem In selectedItems
                ' Each selected row gets its own prompt, seeded with that row's current address.
                ' Cancelling one prompt leaves only that row unchanged.
                Dim initialRange = ExcelProviders.Application.InputBox(ResourceHelper.GetString("InsightStrings", "Select_A_Range"), item.SubItems(1).Text)
                If TypeOf initialRange IsNot Boolean Then
                    item.SubItems(1).Text = DirectCast(initialRange, IRange).Address(True, True, xlReferenceStyle.xlA1, False, Nothing)
                End If
            Next
            ParentForm.Opacity = 100
            ResizeListView()
        Else
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Edit"))
            EditTriggerButton.Focus()
        End If

    End Sub

    Private Sub DeleteTriggerButton_Click(sender As Object, e As EventArgs) Handles DeleteTriggerButton.Click
        Dim selectedItems As ListView.SelectedListViewItemCollection = TriggerListView.SelectedItems
        If selectedItems.Count > 0 Then

            For Each item As ListViewItem In selectedItems
                item.Remove()
            Next
            Dim count = 1
            ' Renumbers the remaining rows from 1 so the labels stay contiguous. Deleting row 2 of
            ' rows 1, 2 and 3 leaves rows labelled 1 and 2.
            For Each item As ListViewItem In TriggerListView.Items
                item.Text = count.ToString
                count = count + 1
            Next
            ResizeListView()
        Else
            XDIFMsgBox.ShowMsg(ResourceHelper.GetString("InsightStrings", "Select_Item_To_Remove"))
            DeleteTriggerButton.Focus()
        End If
    End Sub

    Private Sub EnableTriggers()
        Dim itemSelected As Boolean

        itemSelected = TriggerListView.SelectedItems.Count > 0

        AddTriggerButton.Enabled = TriggerCheckBox.Checked
        ' Edit and Delete need both the trigger switch on and at least one selected row. Add needs
        ' only the switch.
        EditTriggerButton.Enabled = TriggerCheckBox.Checked And itemSelected
        DeleteTriggerButton.Enabled = TriggerCheckBox.Checked And itemSelected
        TriggerListView.Enabled = TriggerCheckBox.Checked

    End Sub

    Private Sub TriggerCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles TriggerCheckBox.CheckedChanged
        EnableTriggers()
    End Sub

    Private Sub TriggerListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TriggerListView.SelectedIndexChanged
        EnableTriggers()

        ' Previews the first selected row by selecting its range in the sheet, if its text still
        ' evaluates to a range.
        If TriggerListView.SelectedItems.Count > 0 Then
            Dim rangeText As String = TriggerListView.SelectedItems(0).SubItems.Item(1).Text
            Dim triggerRange As IRange = TryCast(ExcelProviders.Application.Evaluate(rangeText), IRange)
            If triggerRange IsNot Nothing Then
                triggerRange.Select()
            End If
        End If
    End Sub

#End Region

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Returning to the first tab previews the suppression range again and puts focus back on
        ' its box.
        If TabControl1.SelectedIndex = 0 Then
            HighlightRange(ZeroSuppressionTextBox)
            If Not ZeroSuppressionTextBox.Focused Then
                ZeroSuppressionTextBox.Focus()
            End If

        End If
    End Sub

    Private Sub SetTabSize()
        Dim dpiRatio As Double
        Using g As Graphics = Me.CreateGraphics
            ' Scales the fixed pixel heights from a 96 DPI baseline. At 144 DPI the ratio is 1.5,
            ' so tab 1 gets CInt(457.5) = 458 and the other tabs get 300.
            dpiRatio = g.DpiY / 96
        End Using

        If TabControl1.SelectedIndex = 1 Then
            TabControl1.Height = CInt(305 * dpiRatio)
        Else
            TabControl1.Height = CInt(200 * dpiRatio)
        End If
    End Sub

    Private Sub Textbox_Enter(sender As Object, e As EventArgs) Handles ExcludeRangeTextBox.Enter, ZeroSuppressionTextBox.Enter
        HighlightRange(DirectCast(sender, TextBox))
    End Sub

    Private Sub HighlightRange(textBox As TextBox)
        Dim rangeText As String = textBox.Text
        Dim rangeTextBoxValue As IRange = TryCast(ExcelProviders.Application.Evaluate(rangeText), IRange)
        If rangeTextBoxValue Is Nothing Then
            ' Reference equality here means the user has not changed the selection since the panel
            ' opened. Only in that case is text that does not evaluate to a range answered by
            ' putting the original selection back.
            If _currentSelection Is _initialSelection Then SelectActiveRange()
            Exit Sub
        End If
        Try
            rangeTextBoxValue.TrySelect()
        Catch ex As System.Exception
            If _activeCell IsNot Nothing Then
                _activeCell.Select()
            End If
        End Try
    End Sub

    Private Sub Suppression_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        XDIFMsgBox.ShowOnThread = Threading.Thread.CurrentThread
    End Sub

    Public Sub InitialiseView(viewModel As ISuppressionViewModel) Implements IDataView(Of ISuppressionViewModel).InitialiseView
        ' Captured before anything else, so the user's own selection can be restored on OK, Cancel
        ' or clear.
        _activeCell = ExcelProviders.Application.ActiveCell
        Dim current As Object = ExcelProviders.Application.Selection
        If TypeOf (current) Is IRange Then
            _initialSelection = CType(current, IRange)
            _currentSelection = _initialSelection
        End If
        LoadSuppression(viewModel)
        LoadSuppressionTriggers(viewModel)

        _viewModel = viewModel
        Me.RefEditButtonControl1.Size = New Size(23, 22)
    End Sub

    Public Sub RefreshView() Implements IDataView(Of ISuppressionViewModel).RefreshView
    End Sub

    Public Sub ClosingView() Implements IDataView(Of ISuppressionViewModel).ClosingView
    End Sub

    Private Sub RefEditButtonControl1_Click(sender As Object, e As EventArgs) Handles RefEditButtonControl1.Click
        ' Focus is set before the prompt so the box is the active control. It is set again
        ' afterwards so focus returns to it when the form reappears.
        Me.ZeroSuppressionTextBox.Focus()
        RefEditClick(ZeroSuppressionTextBox)
        Me.ZeroSuppressionTextBox.Focus()
    End Sub

    Friend Sub Excel_SheetSelectionChange(Sh As IWorksheet, Target As IRange)
        Dim selection = TryCast(ExcelProviders.Application.Selection, IRange)
        ' Ignores selections that are not ranges and selections made on a sheet other than the
        ' current selection's sheet, compared case-insensitively. When no current selection
        ' exists, any sheet is accepted.
        If selection Is Nothing OrElse (_currentSelection IsNot Nothing AndAlso Not Sh.Name.Equals(_currentSelection.Worksheet.Name, StringComparison.OrdinalIgnoreCase)) Then Exit Sub
        Dim refEditRange = selection.AsRefEditRange
        Dim refText = refEditRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing)
        Dim sheet = refEditRange.Worksheet.Name
        ' Skips the update when the address and sheet equal the current selection, so repeated
        ' events do not rewrite the box.
        If _currentSelection IsNot Nothing AndAlso refText = _currentSelection.Address(True, True, xlReferenceStyle.xlA1, False, Nothing) AndAlso sheet = _currentSelection.Worksheet.Name Then Exit Sub
        _currentSelection = refEditRange
        ' The picked address goes into whichever text box has focus. When focus is on any other
        ' control, only _currentSelection is updated.
        Dim textbox = TryCast(Me.ActiveControl, TextBox)
        If textbox IsNot Nothing Then
            textbox.Text = refEditRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing)
        End If
    End Sub

    Private Sub RefEditButtonControl2_Click(sender As Object, e As EventArgs) Handles AvoidZeroSuppressionRefEditButton.Click
        ' Follows the same focus, prompt and refocus order as the suppression picker, applied to
        ' the exclude box.
        Me.ExcludeRangeTextBox.Focus()
        RefEditClick(ExcludeRangeTextBox)
        Me.ExcludeRangeTextBox.Focus()
    End Sub

End Class
End Namespace
