' Checkbox column whose new cells are cloned from the disabled-looking cell template.
Namespace Fenmetia.Insight
Public Class DataGridViewDisableCheckboxColumn
    Inherits DataGridViewCheckBoxColumn

    Public Sub New()
        CellTemplate = New DataGridViewDisableCheckboxCell()
    End Sub
End Class
End Namespace
