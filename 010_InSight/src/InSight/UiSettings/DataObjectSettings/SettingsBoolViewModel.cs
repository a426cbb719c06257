/*
 * Binds one boolean data object to its view, writes changes straight through to it, and keeps one
 * earlier value for a single-step undo. Setting the value or resetting it to default records the
 * old value and enables undo. Undo writes that value back and disables undo again. Data object
 * signals and undo both raise a change notification for SettingsValue, so the view rereads the
 * current value.
 */
using P1Infrastructure.DataObjects;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using System;

namespace InSight.UiSettings.DataObjectSettings;

// Controller for the SettingsBool
// Exposes the data for the view to bind to
// Caliburn.Micro will hook the two up together automatically since they have the same root name, "SettingsBool"
class SettingsBoolViewModel : SettingsDataObjectBase<SettingsBoolView>
{
  #region Constructors

  private string _settingsName;
  private IBoolDataObject _dataObject;
  /// <summary>
  /// Holds one level of undo only: each new change or reset overwrites it.
  /// </summary>
  private bool _previous;

  /// <summary>
  /// The data object's event source goes to the base class; the title is taken from the data
  /// object's name.
  /// </summary>
  public SettingsBoolViewModel(IBoolDataObject dataObject) : base(dataObject.DataEventBase)
  {
    _dataObject = dataObject;
    _previous = _dataObject.Value;
    _settingsName = _dataObject.Name;
    Title = SettingsName;
    ButtonContent = "Press Here";
  }

  #endregion
  #region Methods

  protected override void DataEventSignalled()
  {
    NotifyOfPropertyChange(nameof(SettingsValue));
  }

  public event Action SetToDefault;

  public override void OnSetToDefault()
  {
    _previous = _dataObject.Value;
    IsUndoMenuItemEnabled = true;
    _dataObject.DataEventBase.SetToDefault();

    // Raised after the reset, so listeners see the default value already in place.
    SetToDefault?.Invoke();
  }

  public override void OnUndo()
  {
    _dataObject.Value = _previous;
    IsUndoMenuItemEnabled = false;
    NotifyOfPropertyChange(nameof(SettingsValue));
  }

  #endregion

  #region Properties

  // Called by Caliburn.Micro to set the associated label's text.
  public string SettingsName
  {
    get { return _settingsName; }
    set { Set(ref _settingsName, value); }
  }

  public bool SettingsValue
  {
    get { return _dataObject.Value; }
    set
    {
      _previous = _dataObject.Value;
      IsUndoMenuItemEnabled = true;
      _dataObject.Value = value;
      NotifyOfPropertyChange(nameof(SettingsValue));
    }
  }

  public string TooltipText
  {
    get
    {
      string tooltip = null;
      if (ToolTip != null)
        tooltip = ToolTip;

      // With ToolTip "Speed" and Unit "mm" the result is "Speed\nUnit: mm". Unit alone gives
      // "Unit: mm", and with neither set the result is null.
      if (Unit != null)
      {
        if (tooltip != null)
          tooltip = string.Format($"{tooltip}\n");
        tooltip = string.Format($"{tooltip}Unit: " + Unit);
      }

      return tooltip;
    }
  }
  public bool ShowButton { get; set; }

  public string ButtonContent { get; set; }

  public string AutomationId
  {
    // Spaces and dots are stripped, so "Max. Speed" becomes "MaxSpeedId"; AutomationId2 gives
    // "MaxSpeedIdToggle".
    get { return $"{SettingsName.Replace(" ", "").Replace(".", "")}Id"; }
  }

  public string AutomationId2
  {
    get { return $"{SettingsName.Replace(" ", "").Replace(".", "")}IdToggle"; }
  }

  #endregion
}
