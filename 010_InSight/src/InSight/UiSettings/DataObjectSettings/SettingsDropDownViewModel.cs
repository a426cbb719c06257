/*
 * A drop-down settings row over a string data object. Its choices are read once, by reflection,
 * from a ValueAsStringList property when the data object has one. Choosing a different text, or
 * setting to default, first saves the current text for a single-level undo.
 */
using System.Collections.Generic;
using System.Linq;
using P1Infrastructure.DataObjects;

namespace InSight.UiSettings.DataObjectSettings;

/// <summary>
/// Settings row for a choice among texts (e.g. an enum list data object), with a single-level undo.
/// </summary>
internal class SettingsDropDownViewModel : SettingsDataObjectBase<SettingsDropDownView>
{
  private readonly IStringDataObject _dataObject;
  private string _previous;

  public SettingsDropDownViewModel(IStringDataObject dataObject) : base(dataObject.DataEventBase)
  {
    _dataObject = dataObject;
    _previous = dataObject.ValueAsString;
    Title = SettingsName;
    // A list data object names its choices in ValueAsStringList.
    var list = dataObject.GetType().GetProperty("ValueAsStringList")?.GetValue(dataObject) as IEnumerable<string>;
    // A data object without that property, or whose property is not an IEnumerable<string>, gets a
    // one-item list holding its value at construction. The list is never refreshed afterwards.
    SettingsValueList = list?.ToList() ?? new List<string> { dataObject.ValueAsString };
  }

  public string SettingsName => _dataObject.Name;

  public List<string> SettingsValueList { get; }

  public string SelectedSettingsValue
  {
    get { return _dataObject.ValueAsString; }
    set
    {
      // Null or the current text is ignored, so reselecting the shown item neither overwrites
      // _previous nor enables undo.
      if (value == null || value == _dataObject.ValueAsString)
        return;
      _previous = _dataObject.ValueAsString;
      IsUndoMenuItemEnabled = true;
      _dataObject.ValueAsString = value;
      NotifyOfPropertyChange(nameof(SelectedSettingsValue));
    }
  }

  protected override void DataEventSignalled()
  {
    NotifyOfPropertyChange(nameof(SelectedSettingsValue));
  }

  public override void OnSetToDefault()
  {
    _previous = _dataObject.ValueAsString;
    IsUndoMenuItemEnabled = true;
    _dataObject.DataEventBase.SetToDefault();
  }

  public override void OnUndo()
  {
    _dataObject.ValueAsString = _previous;
    IsUndoMenuItemEnabled = false;
    NotifyOfPropertyChange(nameof(SelectedSettingsValue));
  }

  public string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }
}
