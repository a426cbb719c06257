/*
 * Code-behind for the text property editor view; it only loads its XAML.
 */
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera.Properties
{
   public partial class PropertyTextView : UserControl
   {
      public PropertyTextView()
      {
         InitializeComponent();
      }
   }
}
