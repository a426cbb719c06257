/*
 * Code-behind for the unsupported-property view; it only loads its XAML layout.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera.Properties
{
   public partial class PropertyUnsupportedView : UserControl
   {
      public PropertyUnsupportedView()
      {
         InitializeComponent();
      }
   }
}
