/*
 * Presents one string-valued data object as an editable setting with single-step undo, and defines
 * a generic holder of conversion delegates.
 */
using InSight.UiPerformanceDashboard;
using P1Infrastructure.DataObjects;
using System;

namespace InSight.UiSettings.DataObjectSettings
{
  internal class SettingsStringViewModel : SettingsDataObjectBase<SettingsStringView>
  {
    private IStringDataObject _dataObject;
    /// <summary>
    /// Value before the last edit or reset; null means there is nothing to undo.
    /// </summary>
    private string _previous;

    public SettingsStringViewModel(IStringDataObject dataObject) : base(dataObject.DataEventBase)
    {
      _dataObject = dataObject;
      // Title is read from the data object once, at construction.
      Title = SettingsName;
    }

    protected override void DataEventSignalled()
    {
      NotifyOfPropertyChange("SettingsValue");
    }

    public override void OnSetToDefault()
    {
      _previous = _dataObject.ValueAsString;
      IsUndoMenuItemEnabled = true;

      // The value is saved before resetting so that OnUndo can restore it.
      _dataObject.DataEventBase.SetToDefault();
    }

    public override void OnUndo()
    {
      // Undo works once: _previous is cleared afterwards, so a second call does nothing.
      if (_previous != null)
      {
        _dataObject.ValueAsString = _previous;
        _previous = null;
        IsUndoMenuItemEnabled = false;

        NotifyOfPropertyChange("SettingsValue");
      }
    }

    public string SettingsName
    {
      get
      {
        return _dataObject.Name;
      }
    }

    public virtual string SettingsValue
    {
      get
      {
        return _dataObject.ValueAsString;
      }
      set
      {
        // Each edit overwrites the saved value, so only the most recent change can be undone.
        _previous = _dataObject.ValueAsString;
        IsUndoMenuItemEnabled = true;
        _dataObject.ValueAsString = value;
        NotifyOfPropertyChange("SettingsValue");
      }
    }

    public string TooltipText
    {
      get
      {
        // Example: ToolTip "Speed" and Unit "mm" give "Speed\nUnit: mm"; if both are null the
        // result is null.
        string text = null;
        if (this.ToolTip != null)
        {
          text = this.ToolTip;
        }
        if (this.Unit != null)
        {
          if (text != null)
          {
            text = $"{text}\n";
          }
          text = $"{text}Unit: {Unit}";
        }
        return text;
      }
    }

    public string AutomationId
    {
      get
      {
        // Example: a name of "Exposure Time.Max" gives "ExposureTimeMaxId".
        return SettingsName.Replace(" ", "").Replace(".", "") + "Id";
      }
    }
  }

  /// <summary>
  /// TP is the presented type and TU the underlying type; each delegate field stays null until a
  /// caller assigns it.
  /// </summary>
  internal class ValueConverter<TP, TU>
  {
    public delegate string ToPresentationStringDelegate(TP value);
    public delegate TP ToPresentationFromStringDelegate(string value);
    public delegate TP ToPresentationDelegate(TU from);
    public delegate TU ToUnderlyingDelegate(TP from);

    public ValueConverter<TP, TU>.ToPresentationDelegate ToPresentation;
    public ValueConverter<TP, TU>.ToUnderlyingDelegate ToUnderlying;
    public ValueConverter<TP, TU>.ToPresentationFromStringDelegate ToPresentationFromString;
    public ValueConverter<TP, TU>.ToPresentationStringDelegate ToPresentationString;
  }
}
