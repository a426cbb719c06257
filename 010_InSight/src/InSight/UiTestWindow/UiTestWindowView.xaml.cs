/*
 * Code-behind for the test window; the constructor only builds the window from its XAML markup.
 */
using System.Windows;
using P1WindowsFoundation.UiCommon;

namespace InSight.UiTestWindow
{
    /// <summary>
    /// Interaction logic for UiTestWindowView.xaml
    /// </summary>
    public partial class UiTestWindowView : Window
    {
        public UiTestWindowView()
        {
            InitializeComponent();
        }

    }
}
