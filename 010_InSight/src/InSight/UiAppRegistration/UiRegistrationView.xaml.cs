/*
 * Code-behind for the registration view, with no logic of its own. The constructor only builds the
 * control from its XAML markup, which also supplies the partial class's base type.
 */
using System.Windows.Controls;
using Caliburn.Micro;
using P1AppRegistration;
using P1Infrastructure.Logging;
using P1License;
using P1WindowsFoundation;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.Window;
using TextBox = System.Windows.Controls.TextBox;
using Window = System.Windows.Window;

namespace InSight.UiAppRegistration
{
    /// <summary>
    /// Interaction logic for UiRegistrationView.xaml
    /// </summary>
    public partial class UiRegistrationView
    {
        public UiRegistrationView()
        {
            InitializeComponent();
        }
    }
}
