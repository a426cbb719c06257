using System.Windows;

namespace InSight.UiMain.UiEditProcessRecipesDialog
{
  /// <summary>
  /// Interaction logic for EditProcessRecipesView.xaml
  /// </summary>
  public partial class EditProcessRecipesView : Window
  {
    /// <summary>
    /// Window for the recipe dialog; its buttons bind by name to the view model's actions.
    /// </summary>
    public EditProcessRecipesView()
    {
      InitializeComponent();
    }
  }
}
