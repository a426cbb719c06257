' Edits Excel's multithreaded calculation settings through
' ExcelProviders.Application.MultiThreadedCalculation. Load copies the current enabled flag, mode
' and thread count into the controls. The change handlers keep the radio buttons and spinner
' enabled only when they apply. OK writes the settings back and closes, while Close just closes.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend Class ThreadingOptions
    Private Sub Save()
        ' The spinner's Decimal value is narrowed to the integer thread count. The count and the
        ' enabled flag are written even when multithreading is being turned off.
        ExcelProviders.Application.MultiThreadedCalculation.ThreadCount = NumericUpDown1.Value
        ExcelProviders.Application.MultiThreadedCalculation.Enabled = EnableCheckBox.Checked
        Dim threadMode As Interfaces.Excel.xlThreadMode
        ' The Enabled value just written is read back here, so the thread mode is stored only when
        ' multithreading is on.
        If ExcelProviders.Application.MultiThreadedCalculation.Enabled Then
            If AllProcessorsThreadingRadioButton.Checked Then
                threadMode = Interfaces.Excel.xlThreadMode.xlThreadModeAutomatic
            ElseIf ManualThreadingRadioButton.Checked Then
                threadMode = Interfaces.Excel.xlThreadMode.xlThreadModeManual
            End If
            ExcelProviders.Application.MultiThreadedCalculation.ThreadMode = threadMode

        End If
    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        Save()
        Close()
    End Sub

    ''' <summary>
    ''' Closing without Save leaves Excel's settings as they were.
    ''' </summary>
    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closeButton.Click
        Close()

    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles EnableCheckBox.CheckedChanged
        AllProcessorsThreadingRadioButton.Enabled = EnableCheckBox.Checked
        ManualThreadingRadioButton.Enabled = EnableCheckBox.Checked
        DisableSpinner()
    End Sub

    Private Sub ThreadingOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim enabled As Boolean = ExcelProviders.Application.MultiThreadedCalculation.Enabled
        Dim threadCount As Integer = ExcelProviders.Application.MultiThreadedCalculation.ThreadCount
        Dim threadMode As Interfaces.Excel.xlThreadMode = ExcelProviders.Application.MultiThreadedCalculation.ThreadMode
        ' The spinner state set here is recomputed by DisableSpinner at the end of Load, which
        ' also accounts for the mode.
        If enabled Then
            Me.EnableCheckBox.Checked = True
            Me.AllProcessorsThreadingRadioButton.Enabled = True
            Me.ManualThreadingRadioButton.Enabled = True
            Me.NumericUpDown1.Enabled = True
        Else
            Me.EnableCheckBox.Checked = False
            Me.AllProcessorsThreadingRadioButton.Enabled = False
            Me.ManualThreadingRadioButton.Enabled = False
            Me.NumericUpDown1.Enabled = False
        End If
        If threadMode = Interfaces.Excel.xlThreadMode.xlThreadModeAutomatic Then
            Me.AllProcessorsThreadingRadioButton.Checked = True
            Me.ManualThreadingRadioButton.Checked = False
        Else
            Me.AllProcessorsThreadingRadioButton.Checked = False
            Me.ManualThreadingRadioButton.Checked = True
        End If
        ' NumericUpDown throws if the value lies outside its Minimum to Maximum range, so Excel's
        ' thread count must fit the designer's limits.
        NumericUpDown1.Value = threadCount
        ' Any {0} placeholder in the designer text receives the processor count, for example 8.
        AllProcessorsThreadingRadioButton.Text = String.Format(AllProcessorsThreadingRadioButton.Text, Environment.ProcessorCount.ToString)
        DisableSpinner()
        BringToFront()
    End Sub

    Private Sub AllProcessorsThreadingRadioButton_CheckedChanged(sender As Object, e As EventArgs) Handles AllProcessorsThreadingRadioButton.CheckedChanged
        DisableSpinner()
    End Sub

    Private Sub DisableSpinner()
        ' The spinner is enabled only when multithreading is on and manual mode is chosen; for
        ' example, enabled with All processors selected leaves it disabled.
        If AllProcessorsThreadingRadioButton.Checked Or Not EnableCheckBox.Checked Then
            NumericUpDown1.Enabled = False
        Else
            NumericUpDown1.Enabled = True
        End If
    End Sub
End Class
End Namespace
