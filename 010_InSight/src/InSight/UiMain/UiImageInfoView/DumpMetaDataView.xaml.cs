/*
 * Code-behind for the metadata dump window, whose constructor only loads the XAML-defined layout
 * through InitializeComponent.
 */
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Controls;

namespace InSight.UiMain.UiImageInfoView
{
    /// <summary>
    /// Interaction logic for DumpMetaDataView.xaml
    /// </summary>
    public partial class DumpMetaDataView : Window
    {
        public DumpMetaDataView()
        {
            InitializeComponent();
        }
    }
}
