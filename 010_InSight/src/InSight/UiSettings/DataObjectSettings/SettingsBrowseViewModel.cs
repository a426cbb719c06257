using Caliburn.Micro;
using P1Infrastructure.DataObjects;
using P1Infrastructure.Logging;
using System;
using System.IO;
using System.Windows.Forms;

namespace InSight.UiSettings.DataObjectSettings;

// Controller for the SettingsBrowse
// Exposes the data for the view to bind to
// Caliburn.Micro will hook the two up together automatically since they have the same root name, "SettingsBrowse"
class SettingsBrowseViewModel : SettingsDataObjectBase<SettingsBrowseView>
{
  #region Constructors
  /// <summary>
  /// Selects a folder picker or a file picker in OnBrowse; the default is Folder.
  /// </summary>
  public enum BrowserType { Folder, File };
  private IStringDataObject _dataObject;
  private string _previous;

  public SettingsBrowseViewModel(IStringDataObject dataObject) : base(dataObject.DataEventBase)
  {
    _dataObject = dataObject;
    Title = SettingsName;
  }
  #endregion

  protected override void DataEventSignalled()
  {
    NotifyOfPropertyChange(nameof(SettingsValue));
  }
  #region Properties

  public override void OnBrowse()
  {
    if (this.Type == BrowserType.Folder)
    {
      using (System.Windows.Forms.FolderBrowserDialog dlg = new())
      {
        if (Directory.Exists(this.SettingsValue))     //this.SettingsValue is a wrapper, and it's not guaranteed to be a valid path, so check if it works before passing it to the initial directory.
          dlg.SelectedPath = this.SettingsValue;
        if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
          // The SettingsValue setter below takes this snapshot again, so both lines store the
          // value from before the pick.
          _previous = _dataObject.ValueAsString;
          this.SettingsValue = dlg.SelectedPath;
        }
      }
    }
    else if (this.Type == BrowserType.File)
    {
      using (System.Windows.Forms.OpenFileDialog dlg = new())
      {
        // GetDirectoryName can throw on a malformed path; failing to set a start folder is only
        // logged and the dialog still opens.
        try
        {
          if (Directory.Exists(Path.GetDirectoryName(this.SettingsValue)))     //this.SettingsValue is a wrapper, and it's not guaranteed to be a valid path, so check if it works before passing it to the initial directory.
            dlg.InitialDirectory = Path.GetDirectoryName(this.SettingsValue);

        }
        catch (Exception ex)
        {
          Logger.LogWarning($"Could not set initial directory. {ex.Message}");
        }

        if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
          _previous = _dataObject.ValueAsString;
          this.SettingsValue = dlg.FileName;
        }
      }
    }
  }
  public override void OnUndo()
  {
    // Undo does nothing unless an earlier change was recorded; it clears the snapshot, so a second
    // undo does nothing.
    if (_previous == null)
      return;
    _dataObject.ValueAsString = _previous;
    _previous = null;
    IsUndoMenuItemEnabled = false;
    NotifyOfPropertyChange(nameof(SettingsValue));
  }

  public override void OnSetToDefault()
  {
    _previous = _dataObject.ValueAsString;
    IsUndoMenuItemEnabled = true;
    // Unlike the bool editor, no property change is raised here; the display refreshes only
    // through DataEventSignalled.
    _dataObject.DataEventBase.SetToDefault();
  }

  // Called by Caliburn.Micro to set the associated label's text.
  public string SettingsName
  {
    get { return _dataObject.Name; }
  }

  public string SettingsValue
  {
    get { return _dataObject.ValueAsString; }
    set
    {
      // Every write, including typing in the text box, replaces the undo snapshot, so undo goes
      // back just one step.
      _previous = _dataObject.ValueAsString;
      IsUndoMenuItemEnabled = true;
      _dataObject.ValueAsString = value;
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
      return tooltip;
    }
  }
  public BrowserType Type { get; set; }

  public string AutomationId
  {
    get { return $"{SettingsName.Replace(" ", "").Replace(".", "")}Id"; }
  }
  #endregion
}
