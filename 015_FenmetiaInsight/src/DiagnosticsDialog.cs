/*
 * Showing the dialog triggers a garbage collection, a refresh of the embedded diagnostics
 * explorer, then resizing of the form around its statistics grid.
 */
using System;
using System.Windows.Forms;

namespace Fenmetia.Insight
{
    public partial class DiagnosticsDialog
    {
        public DiagnosticsDialog()
        {
            Shown += DiagnosticsDialog_Shown;

            InitializeComponent();
        }

        private void DiagnosticsDialog_Shown(System.Object sender, System.EventArgs e)
        {
            MemoryHelpers.CollectGarbage(0);
            DiagnosticsExplorer1.UpdateUI(true);

            // Sizing runs after UpdateUI so the grid already holds the refreshed rows it is
            // measured against.
            Form_AutosizeWithDataGridView.AutosizeWithDataGridView(this, DiagnosticsExplorer1.StatisticsDataGridView);
        }
    }
}
