/*
 * Code-behind for the camera file window; it only loads its XAML layout.
 */
using System.Windows;

namespace InSight.UiMain.UiCamera.Dialogs
{
   public partial class CameraFileView : Window
   {
      public CameraFileView()
      {
         InitializeComponent();
      }
   }
}
