/*
 * Code-behind for the section control named as the view type of SettingsSectionViewModel, which
 * only loads its XAML.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using P1Infrastructure.Logging;

namespace InSight.UiSettings
{
    /// <summary>
    /// Interaction logic for SettingsSectionView.xaml
    /// </summary>
    public partial class SettingsSectionView : UserControl
    {
        public SettingsSectionView()
        {
            InitializeComponent();
        }
    }
}
