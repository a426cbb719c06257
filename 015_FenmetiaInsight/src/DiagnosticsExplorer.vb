Imports ExcelDna.Integration.CustomUI

Namespace Fenmetia.Insight
    ''' <summary>
    ''' The cache statistics of the data engine (CacheDiagnostics) in a grid, refreshed on request
    ''' (the refresh button, or UpdateUI). Hosted in a form (DiagnosticsController,
    ''' DiagnosticsDialog) or in a task pane.
    ''' </summary>
    Public Class DiagnosticsExplorer
        Inherits ExtendedUserControl
        Implements IDiagnosticsExplorer

        Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private ReadOnly _refreshButton As New Button With {.Text = "Refresh", .Dock = DockStyle.Bottom}

        Public Sub New()
            _grid.Columns.Add("Statistic", "Statistic")
            _grid.Columns.Add("Value", "Value")
            Controls.Add(_grid)
            Controls.Add(_refreshButton)
            Size = New Size(384, 211)
            AddHandler _refreshButton.Click, Sub(s, e) UpdateUI(True)
        End Sub

        Public Property Diagnostics As CacheDiagnostics

        Public Property TaskPane As CustomTaskPane

        Public ReadOnly Property StatisticsDataGridView As DataGridView
            Get
                Return _grid
            End Get
        End Property

        Public Sub InitialiseView() Implements IDiagnosticsExplorer.InitialiseView
            If Diagnostics Is Nothing Then Diagnostics = CacheDiagnostics.Instance
            UpdateUI(False)
        End Sub

        Public Sub UpdateUI() Implements IDiagnosticsExplorer.UpdateUI
            UpdateUI(True)
        End Sub

        ''' <summary>
        ''' Fills the grid from Diagnostics; with refresh, the current instance of the engine's
        ''' diagnostics is read again first.
        ''' </summary>
        Public Sub UpdateUI(refresh As Boolean)
            If refresh AndAlso CacheDiagnostics.Instance IsNot Nothing Then Diagnostics = CacheDiagnostics.Instance
            _grid.Rows.Clear()
            If Diagnostics Is Nothing Then
                _grid.Rows.Add("Status", "Not activated")
                Return
            End If
            _grid.Rows.Add("Data tables", Diagnostics.DataTableCount.ToString("N0"))
            _grid.Rows.Add("Data rows", Diagnostics.DataRows.ToString("N0"))
            _grid.Rows.Add("Size (MB)", Diagnostics.TotalMB.ToString("N2"))
        End Sub

    End Class
End Namespace
