/*
 * Code-behind for the progress bar view; construction just loads its XAML-defined layout.
 */
using System.Windows.Controls;


namespace InSight.UiMain.UiProgressBar
{
    public partial class ProgressBarView
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ProgressBarView()
        {
            InitializeComponent();
        }
    }
}
