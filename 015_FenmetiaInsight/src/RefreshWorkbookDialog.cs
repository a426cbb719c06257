/*
 * Shows a confirmation form whose label mentions the current worksheet when SheetRefresh is set,
 * and whose checkbox mirrors the stored lists-and-tables refresh option. On OK, the form stores
 * the checkbox, reloads the refresh settings and closes, then shows PleaseWait with
 * RefreshHelpers.IsRefreshing raised and the Excel state restored from manual.
 */
using System;
using System.Windows.Forms;
using Fenmetia.Insight.Configuration;
using Insight.Utility;
namespace Fenmetia.Insight
{
	internal partial class RefreshWorkbookDialog
	{
		/// <summary>
		/// Must be set before the form loads, because Load reads it only once to extend the label.
		/// </summary>
		internal bool SheetRefresh;
        public RefreshWorkbookDialog()
		{
			Load += RefreshWorkbookDialog_Load;
            SheetRefresh = false;
			InitializeComponent();
		}
		private void RefreshWorkbookDialog_Load(object sender, EventArgs e)
		{
            Text = AppSettingshelpers.ProductName;
            ListsAndTablesCheckBox.Checked = NameManager.GetRefreshIncludeLists();
			if (SheetRefresh)
			{
				DialogLabel.Text += " in the current worksheet";
			}
			DialogLabel.Text += ".";
		}
		private void SaveSettings()
		{
			// Saved first so the reload below picks up the new option.
			NameManager.SaveRefreshOptions(ListsAndTablesCheckBox.Checked);
			RefreshSettingsManager.LoadSettings();
		}
		private void OK_button_Click(object sender, EventArgs e)
		{
            this.DialogResult = DialogResult.OK;
            var ss = new ExcelStateManager();
            try
            {
                ss.SetToManual();
                SaveSettings();
            }
            finally
            {
                // Runs even if saving throws, so the Excel state is still restored.
                Close();
                RefreshHelpers.IsRefreshing = true ;
                PleaseWait.ShowAsync();
                ss.RestoreFromManual();
                RefreshHelpers.IsRefreshing = false ;
            }
            System.Windows.Forms.Application.DoEvents();
		}
		private void Cancel_button_Click(object sender, EventArgs e)
		{
            this.DialogResult = DialogResult.Cancel;
			Close();
		}   
	}
}
