/*
 * Holds one named, checkable settings group with an optional description line.
 */
using Caliburn.Micro;

namespace InSight.UiSettings.ImportExport;

class OptionViewModel : PropertyChangedBase
{
  private bool _isEnabled;

  public OptionViewModel(string name, string description, bool value)
  {
    OptionName = name;
    Description = description;
    IsEnabled = value;
  }

  public string OptionName { get; private set; }
  public string Description { get; private set; }

  public bool IsEnabled
  {
    get { return _isEnabled; }
    set { Set(ref _isEnabled, value); }
  }

  public bool DescriptionRowIsVisible
  {
    // Only an exactly empty description hides the row, as for "Window Positions"; a null
    // description still shows it.
    get { return Description != ""; }
  }
}
