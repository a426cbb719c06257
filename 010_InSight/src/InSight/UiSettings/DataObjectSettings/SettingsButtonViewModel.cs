/*
 * Turns a button press into a signal on a data object that carries no value. When built to wait
 * for completion, it disables the pressed button before signalling and re-enables it when
 * OnCompletion is called. That call may arrive on another thread.
 */
using P1Infrastructure.DataObjects;
using System.Windows.Controls;

namespace InSight.UiSettings.DataObjectSettings;

internal class SettingsButtonViewModel : SettingsDataObjectBase<SettingsButtonView>
{
  #region Constructors
  private IEmptyDataObject _emptyDataObject;
  private bool _waitForCompletion;
  private Button _button;

  public SettingsButtonViewModel(IEmptyDataObject emptyDataObject, bool waitForCompletion = false) : base(emptyDataObject.DataEventBase)
  {
    _emptyDataObject = emptyDataObject;
    ButtonContent = "Press Here";
    _waitForCompletion = waitForCompletion;
    Title = SettingsName;
  }
  #endregion

  /// <summary>
  /// Nothing to refresh here, because the data object has no value to show.
  /// </summary>
  protected override void DataEventSignalled()
  {
  }

  public void SignalButton(Button button)
  {
    // Only the most recent button is remembered. Without waiting, the button stays enabled and
    // OnCompletion does nothing.
    if(_waitForCompletion)
    {
      _button = button;
      _button.IsEnabled = false;
    }
    _emptyDataObject.DataEventBase.Signal();
  }

  public void OnCompletion()
  {
    if (_waitForCompletion && _button != null)
    {
      // must do dispatcher.invoke so it goes on the main thread
      _button.Dispatcher.Invoke(() =>
      {
        _button.IsEnabled = true;
      });
    }
  }

  #region Properties

  // Called by Caliburn.Micro to set the associated label's text.
  public string SettingsName
  {
    get { return _emptyDataObject.Name; }
  }

  public string ButtonContent { get; set; }
  
  public string TooltipText
  {
    get
    {
      string tooltip = null;
      if (ToolTip != null)
        tooltip = ToolTip;
      return tooltip;
    }
  }

  private bool _isEnabled = true;
  public bool IsEnabled
  {
    get { return _isEnabled; }
    set { Set( ref _isEnabled, value); }
  }

  public string AutomationId
  {
    get { return $"{SettingsName.Replace(" ", "").Replace(".", "")}Id"; }
  }
  #endregion
}
