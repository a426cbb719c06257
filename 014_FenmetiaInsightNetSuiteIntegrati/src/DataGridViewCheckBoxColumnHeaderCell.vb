Imports System.Windows.Forms.VisualStyles

''' <summary>
''' A column header that draws a check box (select all / clear all). A click toggles Value and
''' raises CheckedChanged with the click's cell arguments.
''' </summary>
Public Class DataGridViewCheckBoxColumnHeaderCell
    Inherits DataGridViewColumnHeaderCell

    ''' <summary>
    ''' Backs Value; because Value uses Shadows, code that reaches this cell through a
    ''' DataGridViewColumnHeaderCell reference gets the base Value, not this flag.
    ''' </summary>
    Private _checked As Boolean

    Public Event CheckedChanged(sender As Object, e As DataGridViewCellMouseEventArgs)

    Public Shadows Property Value As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            _checked = value
            ' Repaints only when the cell is in a grid and on a real column; otherwise it just
            ' stores the flag, which the next paint draws.
            If DataGridView IsNot Nothing AndAlso ColumnIndex >= 0 Then DataGridView.InvalidateCell(Me)
        End Set
    End Property

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, dataGridViewElementState As DataGridViewElementStates,
                                  value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle,
                                  advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        ' The base paint draws the header's background, border and text first, and the check box
        ' goes on top.
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        Dim glyph = CheckBoxRenderer.GetGlyphSize(graphics, CheckBoxState.UncheckedNormal)
        ' Centres the glyph: for a 100 by 24 cell and a 13 by 13 glyph, (100 - 13) \ 2 = 43 and
        ' (24 - 13) \ 2 = 5, so the box sits at X + 43, Y + 5, and integer division drops the half
        ' pixel.
        Dim location As New Point(cellBounds.X + (cellBounds.Width - glyph.Width) \ 2, cellBounds.Y + (cellBounds.Height - glyph.Height) \ 2)
        CheckBoxRenderer.DrawCheckBox(graphics, location, If(_checked, CheckBoxState.CheckedNormal, CheckBoxState.UncheckedNormal))
    End Sub

    Protected Overrides Sub OnMouseClick(e As DataGridViewCellMouseEventArgs)
        ' Any click on the header toggles the flag, wherever it lands in the cell; the flag
        ' changes and the cell repaints before CheckedChanged fires, so handlers read the new
        ' Value.
        Value = Not _checked
        RaiseEvent CheckedChanged(Me, e)
        MyBase.OnMouseClick(e)
    End Sub

End Class
