' A dialog that lets the user pick worksheet ranges for the nominal segment, account segment,
' budget code and period. It also sets two minimum lengths and a nominal-or-account detail choice,
' and stores everything through NameManager. On load it records the active cell, links each picker
' button to its text box through Tag, and fills the controls from saved values. OK parses each
' non-blank reference and stops with a message at the first invalid one; otherwise it saves and
' reselects the original cell. Cancel only reselects it.
Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Public Class DefineBudgetRanges
    ''' <summary>
    ''' Cell that was active when the form loaded. OK, Cancel and failed highlights select it again,
    ''' because picking or highlighting ranges moves the worksheet selection; it is skipped if it is
    ''' Nothing.
    ''' </summary>
    Private _activeCell As IRange = Nothing

#Region "event handlers"

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Dim nominalDetail As List(Of IRange) = New List(Of IRange)
        ' A blank box leaves the list empty instead of failing. Only a COMException from Range is
        ' caught here, and any such failure returns before anything is saved.
        Try
            If Not String.IsNullOrWhiteSpace(NominalSegment1TextBox.Text) Then
                nominalDetail.Add(ExcelProviders.Application.Range(NominalSegment1TextBox.Text))
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            XDIFMsgBox.ShowEx(New InsightException("Nominal cell reference is invalid", ex))
            Return
        End Try

        Dim accountDetail As List(Of IRange) = New List(Of IRange)
        Try
            If Not String.IsNullOrWhiteSpace(AccountSegment1TextBox.Text) Then
                accountDetail.Add(ExcelProviders.Application.Range(AccountSegment1TextBox.Text))
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            XDIFMsgBox.ShowEx(New InsightException("Account cell reference is invalid", ex))
            Return
        End Try

        Dim accountDetailSetting As String
        ' Stored as one letter, "N" when nominal detail is checked and "A" otherwise, which are
        ' the two codes the Load handler maps back to the radio buttons.
        If NominalDetailRadioButton.Checked Then accountDetailSetting = "N" Else accountDetailSetting = "A"

        ' Stays Nothing when the box is blank, so SaveBudgetRanges receives Nothing for an unset
        ' budget code range.
        Dim budgetCodeRange As IRange = Nothing
        Try
            If Not String.IsNullOrWhiteSpace(BudgetCodeTextBox.Text) Then
                budgetCodeRange = ExcelProviders.Application.Range(BudgetCodeTextBox.Text)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            XDIFMsgBox.ShowEx(New InsightException("Budget code cell reference is invalid", ex))
            Return
        End Try

        Dim periodRange As IRange = Nothing
        Try
            If Not String.IsNullOrWhiteSpace(PeriodTextBox.Text) Then
                periodRange = ExcelProviders.Application.Range(PeriodTextBox.Text)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            XDIFMsgBox.ShowEx(New InsightException("Period cell reference is invalid", ex))
            Return
        End Try

        ' Reached only after all four references have parsed or were blank. The NumericUpDown
        ' values are passed as Decimal.
        NameManager.SaveBudgetRanges(nominalDetail, accountDetail, accountDetailSetting, budgetCodeRange, periodRange, MinNomLengthNumericUpDown.Value, MinAccountLengthNumericUpDown.Value)

        If _activeCell IsNot Nothing Then
            _activeCell.Select()
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        If _activeCell IsNot Nothing Then
            _activeCell.Select()
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub RefEditButton_Click(sender As Object, e As EventArgs) Handles NominalSegment1Button.Click, AccountSegment1Button.Click,
                                                                              BudgetCodeButton.Click, PeriodButton.Click

        ' Opacity 0 keeps the form out of the way while the Excel input box collects a selection;
        ' opacity is set again at the end of this handler.
        Me.Opacity = 0
        ' Relies on the Tag assignments made in the Load handler to find which text box this
        ' button fills.
        Dim textBox = CType(CType(sender, RefEditButtonControl).Tag, System.Windows.Forms.TextBox)

        ' The box's current text is offered as the default. If the input box returns anything
        ' other than a range, the text box is left unchanged.
        Dim rangeReference As Object = ExcelProviders.Application.InputBox("Select a Range", textBox.Text)
        textBox.Focus()

        If TypeOf rangeReference Is IRange Then
            Dim selectRange As IRange = CType(rangeReference, IRange)
            ' Accepts ranges whose first and last rows match or whose first and last columns
            ' match. For example, A1:A10 and B2:F2 pass, A1:B2 is rejected, and a single cell
            ' passes both tests.
            If (selectRange.RowFirst = selectRange.RowLast) OrElse (selectRange.ColumnFirst = selectRange.ColumnLast) Then
                Dim refText As String = selectRange.Address()
                textBox.Text = ExcelReferenceManager.DeQualifyReference(refText)
                selectRange.Select()
            Else
                XDIFMsgBox.ShowMsg("Selected range must be a single row or column.")
            End If

        End If
        Me.Opacity = 100

    End Sub

    Private Sub DefineBudgetRanges_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Captured before anything in the dialog changes the selection, so it can be restored
        ' later.
        _activeCell = ExcelProviders.Application.ActiveCell

        BudgetCodeButton.Tag = BudgetCodeTextBox
        PeriodButton.Tag = PeriodTextBox
        NominalSegment1Button.Tag = NominalSegment1TextBox
        AccountSegment1Button.Tag = AccountSegment1TextBox

        ' Saved values are read back in the same shapes that OK writes: two lengths, a one-letter
        ' setting and four ranges.
        MinAccountLengthNumericUpDown.Value = NameManager.GetAccountLength()
        MinNomLengthNumericUpDown.Value = NameManager.GetNominalLength()
        ' Any value other than "N" or "A" leaves both radio buttons as the designer set them.
        Select Case NameManager.GetNomAccountSetting()
            Case "N"
                NominalDetailRadioButton.Checked = True
            Case "A"
                AccountDetailRadioButton.Checked = True
        End Select

        BudgetCodeTextBox.Text = UserValuesManager.GetValueString(NameManager.GetBudgetRange())
        PeriodTextBox.Text = UserValuesManager.GetValueString(NameManager.GetPeriodRange())
        NominalSegment1TextBox.Text = UserValuesManager.GetValueString(NameManager.GetNominalRange(1))
        AccountSegment1TextBox.Text = UserValuesManager.GetValueString(NameManager.GetAccountRange(1))

        SetRefEditButtonSizes(Me)
    End Sub

    Private Sub SetRefEditButtonSizes(control As System.Windows.Forms.Control)
        ' The tree is searched recursively, so these buttons are found even inside nested panels
        ' or group boxes; each match is given a fixed 23 by 22 size.
        Dim buttonNames As String() = {"BudgetCodeButton", "PeriodButton", "AccountSegment1Button", "NominalSegment1Button"}
        For Each ctl As System.Windows.Forms.Control In control.Controls
            If TypeOf ctl Is System.Windows.Forms.Button AndAlso buttonNames.Contains(ctl.Name) Then
                ctl.Size = New System.Drawing.Size(23, 22)
            End If
            If ctl.HasChildren Then
                SetRefEditButtonSizes(ctl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every TextBox at any depth. It recurses only into controls that are not text boxes
    ''' and that have children.
    ''' </summary>
    Private Sub clearTextBoxes(container As System.Windows.Forms.Control)
        For Each ctrl As System.Windows.Forms.Control In container.Controls
            If TypeOf (ctrl) Is System.Windows.Forms.TextBox Then
                CType(ctrl, System.Windows.Forms.TextBox).Text = String.Empty
            ElseIf ctrl.Controls.Count > 0 Then
                clearTextBoxes(ctrl)
            End If
        Next
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As EventArgs) Handles ClearButton.Click
        clearTextBoxes(Me)
    End Sub

    Private Sub RangeTextBoxes_Enter(sender As Object, e As EventArgs) Handles NominalSegment1TextBox.Enter, AccountSegment1TextBox.Enter,
                                                                               BudgetCodeTextBox.Enter, PeriodTextBox.Enter
        HighlightTextboxRange(CType(sender, System.Windows.Forms.TextBox))
    End Sub

    Private Sub HighlightTextboxRange(textbox As System.Windows.Forms.TextBox)
        Try
            ' The typed text is evaluated as a formula. A range result is selected so the user
            ' sees it, and any other result does nothing. An exception, such as from text that
            ' does not evaluate, reselects the cell saved at load.
            Dim refersTo As Object = ExcelProviders.Application.Evaluate(textbox.Text)
            If TypeOf refersTo Is IRange Then
                CType(refersTo, IRange).Select()
            End If
        Catch ex As Exception
            If _activeCell IsNot Nothing Then
                _activeCell.Select()
            End If
        End Try
    End Sub

#End Region

End Class
