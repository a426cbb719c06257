' Draws checkbox cells that look disabled while read-only. The base class paints the normal cell
' first, and then a disabled glyph is drawn centred over its checkbox.
Imports System.Windows.Forms.VisualStyles

Namespace Fenmetia.Insight
Public Class DataGridViewDisableCheckboxCell
    Inherits DataGridViewCheckBoxCell

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, elementState As DataGridViewElementStates,
                                  value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle,
                                  advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)

        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)

        If Me.ReadOnly Then
            Dim pos As Point
            Dim size As Size
            size = CheckBoxRenderer.GetGlyphSize(graphics, CheckBoxState.CheckedDisabled)
            pos = cellBounds.Location
            ' Centres the glyph in the cell. For example, a 13-pixel glyph in a 100-wide, 22-high
            ' cell gives offsets (100-13-1)/2 = 43 and (22-13-1)/2 = 4.
            pos.Offset(CInt((cellBounds.Width - size.Width - 1) / 2), CInt((cellBounds.Height - size.Height - 1) / 2))
            ' Only a boxed Boolean True draws as checked. Nothing, False or any other value draws
            ' the unchecked disabled glyph.
            If True.Equals(value) Then
                CheckBoxRenderer.DrawCheckBox(graphics, pos, CheckBoxState.CheckedDisabled)
            Else
                CheckBoxRenderer.DrawCheckBox(graphics, pos, CheckBoxState.UncheckedDisabled)
            End If
        Else
            ' Editable cells take the grid's default background colour.
            Style.BackColor = DataGridView.DefaultCellStyle.BackColor
        End If
    End Sub
End Class

End Namespace
