Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Asks for one series of a chart: its name (text or a cell), its range and its colour. CreateChart
''' opens it to add a row to, or edit a row of, its series grids.
''' </summary>
Public Class EditSeries

    Private ReadOnly _excelApplication As IApplication
    Private _seriesColour As Integer = RGB(255, 0, 0)

    Public Sub New(ByVal excelApplication As IApplication)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _excelApplication = excelApplication
        SeriesNameButton.Tag = SeriesNameTextBox
        SeriesRangeButton.Tag = SeriesRangeTextBox

    End Sub

    ''' <summary>
    ''' Shows the dialog with the given values (a new series when none are given) and returns what
    ''' was entered, or Nothing when it was cancelled. A colour that is not a whole number stays
    ''' red, as CreateChart reads it.
    ''' </summary>
    Public Function ShowAndReturnObject(Optional ByVal seriesName As String = "", Optional ByVal seriesRange As String = "",
                                        Optional ByVal seriesColour As String = Nothing) As SeriesDefinition
        SeriesNameTextBox.Text = seriesName
        SeriesRangeTextBox.Text = seriesRange
        Dim colour As Integer
        If seriesColour IsNot Nothing AndAlso Integer.TryParse(seriesColour, colour) Then _seriesColour = colour
        ShowColour()

        If ShowDialog() <> DialogResult.OK Then Return Nothing
        Return New SeriesDefinition(SeriesNameTextBox.Text, SeriesRangeTextBox.Text, _seriesColour)
    End Function

    Private Sub ShowColour()
        ColourButton.BackColor = System.Drawing.ColorTranslator.FromOle(_seriesColour)
    End Sub

    ''' <summary>
    ''' The range must be a reference Excel can evaluate; the name may be anything.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Dim series As Object = Nothing
        If Not String.IsNullOrWhiteSpace(SeriesRangeTextBox.Text) Then series = _excelApplication.Evaluate(SeriesRangeTextBox.Text)
        If Not TypeOf series Is IRange Then
            XDIFMsgBox.ShowMsg("Please select a range for the series.")
            SeriesRangeTextBox.Focus()
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' The dialog is hidden while the user picks cells with Excel's input box; a cancelled box
    ''' leaves the text as it was.
    ''' </summary>
    Private Sub RefEditButton_Click(sender As Object, e As EventArgs) Handles SeriesNameButton.Click, SeriesRangeButton.Click
        Dim textBox = DirectCast(DirectCast(sender, Button).Tag, TextBox)
        Opacity = 0
        Try
            Dim result As Object = _excelApplication.InputBox("Select a Range", textBox.Text)
            If TypeOf result Is IRange Then
                textBox.Text = GetRangeString(DirectCast(result, IRange))
            ElseIf Not TypeOf result Is Boolean AndAlso result IsNot Nothing Then
                textBox.Text = result.ToString
            End If
        Finally
            Opacity = 1
            textBox.Focus()
        End Try
    End Sub

    ''' <summary>
    ''' An absolute address, with the sheet's name only for a range on another sheet.
    ''' </summary>
    Private Function GetRangeString(ByVal range As IRange) As String
        Dim address As String = range.Address(RowAbsolute:=True, ColumnAbsolute:=True, ReferenceStyle:=XlReferenceStyle.xlA1, External:=False, RelativeTo:=Nothing)
        If range.Worksheet.Name <> _excelApplication.ActiveSheet.Name Then
            Return "'" & range.Worksheet.Name.Replace("'", "''") & "'!" & address
        End If
        Return address
    End Function

    ''' <summary>
    ''' Picks the colour; the dialog's custom colours are kept in the user's settings.
    ''' </summary>
    Private Sub ColourButton_Click(sender As Object, e As EventArgs) Handles ColourButton.Click
        Using dialog As New ColorDialog()
            dialog.FullOpen = True
            dialog.CustomColors = AppSettingsHelpers.GetCustomColours().ToArray()
            dialog.Color = System.Drawing.ColorTranslator.FromOle(_seriesColour)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _seriesColour = System.Drawing.ColorTranslator.ToOle(dialog.Color)
                AppSettingsHelpers.SaveCustomColours(dialog.CustomColors)
                ShowColour()
            End If
        End Using
    End Sub

End Class

''' <summary>
''' One series as EditSeries returns it: the name, the range's address and the colour (an OLE colour).
''' </summary>
Public Class SeriesDefinition
    Public ReadOnly Property SeriesName As String
    Public ReadOnly Property SeriesRange As String
    Public ReadOnly Property SeriesColour As Integer

    Public Sub New(seriesName As String, seriesRange As String, seriesColour As Integer)
        Me.SeriesName = seriesName
        Me.SeriesRange = seriesRange
        Me.SeriesColour = seriesColour
    End Sub
End Class
