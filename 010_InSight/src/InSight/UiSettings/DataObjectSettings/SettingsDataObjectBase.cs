using System.Windows.Controls;
using System.Windows.Threading;
using P1Infrastructure.DataEvents;

namespace InSight.UiSettings.DataObjectSettings;

/// <summary>
/// Base of a settings row over one data event: the event's signals reach DataEventSignalled on the
/// thread that built the row, and the row offers set-to-default and a single-level undo.
/// </summary>
internal abstract class SettingsDataObjectBase<TView> : SettingsItemBase<TView>, IDataEventHandler where TView : UserControl
{
  private bool _isUndoMenuItemEnabled;

  protected SettingsDataObjectBase(DataEventBase dataEventBase)
  {
    DataEventHandler = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
    dataEventBase?.Subscribe(DataEventHandler);
  }

  /// <summary>Hands data event signals to this row on its own thread; other events subscribe it too.</summary>
  public DataEventDispatcher DataEventHandler { get; }

  /// <summary>Null when the row has no tool tip.</summary>
  public string ToolTip { get; set; }

  /// <summary>Null when the value has no unit.</summary>
  public string Unit { get; set; }

  public string Description { get; set; }

  public bool IsUndoMenuItemEnabled
  {
    get { return _isUndoMenuItemEnabled; }
    set { Set(ref _isUndoMenuItemEnabled, value); }
  }

  public void HandleDataEvent(int clientId, DataEventBase dataEvent)
  {
    DataEventSignalled();
  }

  /// <summary>Called when the data event (or another subscribed event) signals.</summary>
  protected abstract void DataEventSignalled();

  public virtual void OnSetToDefault()
  {
  }

  public virtual void OnUndo()
  {
  }

  /// <summary>The row's browse button (for rows that pick a file or folder).</summary>
  public virtual void OnBrowse()
  {
  }
}
