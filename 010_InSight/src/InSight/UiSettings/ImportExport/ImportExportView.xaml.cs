/*
 * Code-behind for the import and export window, which only loads its XAML content.
 */
using System.Windows;
using P1Infrastructure.Localization;

namespace InSight.UiSettings.ImportExport
{
    public partial class ImportExportView : Window
    {
        public ImportExportView()
        {
            InitializeComponent();
        }
    }
}
