/*
 * Code-behind for the license window; the constructor only loads the XAML-defined layout through
 * InitializeComponent and adds no logic.
 */
using P1.CameraSdk;

using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;

using System.Windows;
using System.Windows.Controls;

namespace InSight.UiLicense
{
    /// <summary>
    /// Interaction logic for LicenseView.xaml
    /// </summary>
    public partial class LicenseView : Window
    {
        #region CTOR, etc.
        public LicenseView()
        {
            InitializeComponent();
        }
        #endregion
    }
}
