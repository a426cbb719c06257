Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Asks whether the formulas of the selection (a range, the selected sheets or the workbook) are
    ''' to be locked (kept as formulas that no refresh changes) or dropped (replaced by their values,
    ''' all of them or only the links). DropMode holds the choice after OK.
    ''' </summary>
    Friend Class LockFormulasDialog
        Inherits Form

        Private ReadOnly _lockRadioButton As New RadioButton With {.Text = "Lock formulas", .Checked = True, .AutoSize = True}
        Private ReadOnly _dropAllRadioButton As New RadioButton With {.Text = "Drop formulas (keep the values)", .AutoSize = True}
        Private ReadOnly _dropLinksRadioButton As New RadioButton With {.Text = "Drop links only", .AutoSize = True}
        Private ReadOnly _messageLabel As New Label With {.AutoSize = True}

        Public Sub New()
            Dim layout As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(10)}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            buttons.Controls.AddRange({cancelButton, okButton})
            layout.Controls.AddRange({_messageLabel, _lockRadioButton, _dropAllRadioButton, _dropLinksRadioButton})
            Controls.Add(layout)
            Controls.Add(buttons)
            AcceptButton = okButton
            Me.CancelButton = cancelButton
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(320, 170)
            Text = AppSettingshelpers.ProductName
        End Sub

        Friend Property SelectionType As SelectionType

        ''' <summary>Lock, All (drop every formula) or DropLinks.</summary>
        Friend ReadOnly Property DropMode As DropMode
            Get
                If _lockRadioButton.Checked Then Return DropMode.Lock
                If _dropLinksRadioButton.Checked Then Return DropMode.DropLinks
                Return DropMode.All
            End Get
        End Property

        Protected Overrides Sub OnLoad(e As EventArgs)
            Dim target As String
            Select Case SelectionType
                Case SelectionType.Range
                    target = ResourceHelper.GetString("InsightStrings", "Selected_Range")
                Case SelectionType.MultipleSheets
                    target = ResourceHelper.GetString("InsightStrings", "Selected_Worksheets")
                Case Else
                    target = "workbook"
            End Select
            _messageLabel.Text = "Formulas of the " & target.Replace("_", " ").ToLower() & ":"
            ' Only a range can have its links dropped alone; sheets and workbooks are locked or dropped.
            _dropLinksRadioButton.Visible = (SelectionType = SelectionType.Range)
            MyBase.OnLoad(e)
        End Sub

    End Class
End Namespace
