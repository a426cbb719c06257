' Edits a filter item's column name and type, where the type is the Tag string of whichever radio
' button in FilterFlowLayoutPanel is checked. The caller passes the initial values and a screen
' position to the constructor, then reads ColumnName and Type back once the dialog returns OK.
Namespace Fenmetia.Insight
Friend Class EditFilterItemDialog

    Friend Property ColumnName As String

    Friend Property Type As String

    ''' <summary>
    ''' A position equal to the default Point (0,0) is treated as none, so the form keeps its
    ''' default placement.
    ''' </summary>
    Friend Sub New(position As System.Drawing.Point, name As String, type As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If position <> Nothing Then SetDesktopLocation(position.X, position.Y)

        Me.ColumnName = name
        Me.Type = type

    End Sub

    Private Sub EditFilterItemDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ColumnNameTextBox.Text = ColumnName
        CheckRadioButton(Type)

    End Sub

    Private Sub CheckRadioButton(value As String)

        For Each radiobutton In FilterFlowLayoutPanel.Controls.OfType(Of RadioButton)
            ' Tag is compared as an object, so a button matches only when its Tag is a String
            ' equal to value; if none match, no button is checked.
            If value.Equals(radiobutton.Tag) Then
                radiobutton.Checked = True
                Exit Sub
            End If
        Next

    End Sub

    Private Function GetRadioButtonValue() As String

        ' Stays an empty string when no radio button is checked.
        Dim type As String = ""
        For Each cntrl In FilterFlowLayoutPanel.Controls
            If TypeOf cntrl Is RadioButton Then
                Dim rb As RadioButton = DirectCast(cntrl, RadioButton)
                If rb.Checked Then
                    type = rb.Tag.ToString
                    Exit For
                End If
            End If
        Next

        Return type

    End Function

    Private Sub CloseForm()

        ' The properties are overwritten only on this path, so cancelling leaves the constructor's
        ' values in place.
        ColumnName = ColumnNameTextBox.Text
        Type = GetRadioButtonValue()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    'Double-clicking a radiobutton selects it and closes the dialog
    Private Sub RadioButton_MouseDown(sender As Object, e As MouseEventArgs) Handles GreaterThanEqualRadioButton.MouseDown, LessThanEqualRadioButton.MouseDown, GreaterThanRadioButton.MouseDown, LessThanRadioButton.MouseDown, EqualRadioButton.MouseDown, NotEqualButton.MouseDown

        If e.Clicks > 1 Then CloseForm()

    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        CloseForm()
    End Sub
End Class
End Namespace
