/*
 * Code-behind for the splash window. It rounds the window's corners once the native window exists,
 * and exposes write-only properties that push progress text and a background image into named XAML
 * elements.
 */
using System.Windows;
using System.Windows.Media;

namespace InSight.UiSplashScreen
{
    /// <summary>
    /// Interaction logic for SplashScreen.xaml
    /// </summary>
    public partial class SplashScreen : Window
    {
        public SplashScreen()
        {
            InitializeComponent();
        }

        protected override void OnSourceInitialized(System.EventArgs e)
        {
            base.OnSourceInitialized(e);
            // This runs at source initialization, the point where WPF has created the window's
            // native handle.
            P1WindowsFoundation.Window.WindowCornerHelper.ApplyRoundedCorners(this);
        }

        public string Text
        {
            set { ProgressText.Text = value; }
        }

        public ImageSource SplashImage
        {
            set { BackgroundImage.Source = value; }
        }

    }

}
