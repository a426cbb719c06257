' Modal dialog that lets the user pick one visible table from a model, returning it or Nothing on
' cancel. Show sets the model before ShowDialog so the Load handler can bind the visible tables.
' The filter button rebinds to tables whose alias starts with the typed text.
Imports System.Windows.Forms
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend Class SelectTable

    Private _model As DBModel
    Friend ReadOnly Property SelectedTable As DBTable
        Get
            Return BindingSource1.Current
        End Get
    End Property

    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Shared Function Show(model As DBModel) As DBTable
        Using selectTable As New SelectTable()
            ' Must precede ShowDialog, since Load calls ResetDataSource, which reads _model.
            selectTable._model = model
            If selectTable.ShowDialog() = DialogResult.OK Then
                ' Read before Using disposes the form; an empty list yields no current item.
                Return selectTable.SelectedTable
            Else
                Return Nothing
            End If
        End Using
    End Function

    Private Sub ResetDataSource()
        BindingSource1.DataSource = _model.DBTables.Where(Function(item) item.IsVisible).Select(Function(item) item)
    End Sub

    Private Sub ApplyFilter()
        ' Blank or whitespace-only text shows every visible table.
        If String.IsNullOrWhiteSpace(filterTextBox.Text) Then
            ResetDataSource()
            Exit Sub
        End If

        ' E.g. "Ord" matches alias "Orders"; whether "orders" matches depends on CaseSensitive.
        BindingSource1.DataSource = _model.DBTables.Where(Function(item) item.IsVisible And item.Alias.StartsWith(filterTextBox.Text, _model.CaseSensitive.GetOrdinalComparison())).Select(Function(item) item)
    End Sub

    Private Sub SelectTable_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ResetDataSource()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OKButton.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles closeButton.Click
        DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Double-click accepts whichever table is current in the binding source.
    ''' </summary>
    Private Sub DataGridView_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView.CellDoubleClick
        DialogResult = DialogResult.OK
    End Sub

    Private Sub filterButton_Click(sender As Object, e As EventArgs) Handles filterButton.Click
        ApplyFilter()
    End Sub

End Class
End Namespace
