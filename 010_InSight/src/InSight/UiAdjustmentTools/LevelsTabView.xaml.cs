/*
 * Code-behind for the levels tab control, which only loads its XAML markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiAdjustmentTools
{
    public partial class LevelsTabView : UserControl
    {
        public LevelsTabView()
        {
            InitializeComponent();
        }
    }
}
