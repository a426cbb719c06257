' A dialog for choosing an ascending or descending sort. The constructor stores the incoming sort
' string, and Load checks the matching radio button. Clicking OK, or double-clicking either radio
' button, reads the checked button's Tag back into Sort and closes with OK.
Namespace Fenmetia.Insight
Friend Class EditSortItemDialog

    ''' <summary>
    ''' If position equals the default Point (0,0), the form keeps its default location.
    ''' </summary>
    Friend Sub New(ByVal position As Point, ByVal sort As String)

        ' This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        If position <> Nothing Then SetDesktopLocation(position.X, position.Y)
        Me.Sort = sort

    End Sub

    Private Sub EditSortItemDialog_Load(
        ByVal sender As Object,
        ByVal e As System.EventArgs
    ) Handles MyBase.Load
        CheckRadioButton(Me.Sort)
    End Sub

    Private Sub CheckRadioButton(ByVal value As String)
        Dim rb As RadioButton
        ' Only the exact string "Asc" selects ascending; any other value, including an empty
        ' string, checks descending.
        Select Case value
            Case "Asc"
                rb = Me.AscendingRadioButton
            Case Else
                rb = Me.DescendingRadioButton
        End Select
        rb.Checked = True
    End Sub

    ''' <summary>
    ''' Returns the Tag of the first checked radio button in SortGroupBox, or "" if none is checked.
    ''' A checked button must have a non-Nothing Tag.
    ''' </summary>
    Private Function GetRadioButtonValue() As String
        GetRadioButtonValue = ""
        For Each control As Object In Me.SortGroupBox.Controls
            If TypeOf control Is RadioButton Then
                Dim rb As RadioButton = DirectCast(control, RadioButton)
                If rb.Checked Then
                    GetRadioButtonValue = rb.Tag.ToString
                    Exit For
                End If
            End If
        Next
    End Function

    Private Sub RadioButton_MouseDown(
        ByVal sender As Object,
        ByVal e As System.Windows.Forms.MouseEventArgs
    ) Handles DescendingRadioButton.MouseDown, AscendingRadioButton.MouseDown
        ' A double-click commits immediately, just as OK does.
        If e.Clicks > 1 Then
            CloseForm()
        End If
    End Sub

    Private Sub OKButton_Click(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles OKButton.Click
        CloseForm()
    End Sub
    Private Sub CloseForm()
        Me.Sort = GetRadioButtonValue()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Friend Property Sort As String

End Class
End Namespace
