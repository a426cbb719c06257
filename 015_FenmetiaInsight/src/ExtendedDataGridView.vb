' Draws a message across the grid when it has no rows and the show flag is set. Both property
' setters invalidate the control, so the next paint picks up a changed text or flag. After the
' base painting, it covers a one-row band with the background color and draws the text centered in
' it, on one line, trimmed at a word with an ellipsis.
Imports System.ComponentModel

Namespace Fenmetia.Insight

Public Class ExtendedDataGridView

    Private _emptyDataText As String = "No data found"
    Private _showEmptyDataText As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    <Browsable(True)> <DefaultValue("No data found")>
    Public Property EmptyDataText() As String
        Get
            Return Me._emptyDataText
        End Get
        Set(ByVal value As String)
            Me._emptyDataText = value
            ' Forces a repaint so the new text shows without waiting for another paint.
            Me.Invalidate()
        End Set
    End Property

    <Browsable(True)> <DefaultValue(False)>
    Public Property ShowEmptyDataText() As Boolean
        Get
            Return Me._showEmptyDataText
        End Get
        Set(ByVal value As Boolean)
            Me._showEmptyDataText = value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Base painting runs first so the band and message end up on top of it.
        MyBase.OnPaint(e)
        If (ShowEmptyDataText AndAlso Me.Rows.Count = 0) Then
            ' The band is one pixel shorter than a row: a 22-pixel template gives 21.
            Dim rowheight As Integer = RowTemplate.Height - 1
            Dim headerHeight As Integer = ColumnHeadersHeight + 2

            ' Create a format object to customize the
            ' message string's alignment.
            Dim stringFormat As New StringFormat
            stringFormat.Alignment = StringAlignment.Center
            stringFormat.LineAlignment = StringAlignment.Center
            stringFormat.Trimming = StringTrimming.EllipsisWord
            stringFormat.FormatFlags = StringFormatFlags.NoWrap

            ' Create a new "bold" font object based on the grid
            ' control's existing Font.
            Dim newFont As New Drawing.Font(Font.FontFamily, 10.0F, System.Drawing.FontStyle.Bold)

            Dim g As Graphics = e.Graphics
            Using newFont
                ' Create the message "header" and display it.
                Using brush As New SolidBrush(SystemColors.Highlight)
                    ' The band's top edge, not its middle, sits at half the control height: at
                    ' height 300 with a 21-pixel band it covers rows 150 to 170, inset one pixel
                    ' on each side.
                    Dim paintRect As New Rectangle(New Point(1, Me.Height \ 2), New Size(Me.Width - 2, rowheight))
                    Dim bgBrush = New SolidBrush(BackgroundColor)
                    g.FillRectangle(bgBrush, paintRect)
                    bgBrush.Dispose()
                    g.DrawString(EmptyDataText, Font, Brushes.Black, paintRect, stringFormat)
                End Using
            End Using

        End If
    End Sub
End Class

End Namespace
