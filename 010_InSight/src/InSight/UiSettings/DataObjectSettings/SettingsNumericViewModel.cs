using System;
using System.Globalization;
using P1Infrastructure.DataObjects;

namespace InSight.UiSettings.DataObjectSettings;

/// <summary>
/// Settings row for a number: text entry, down/up buttons that step by the data object's step,
/// and an optional slider. Values are kept within the data object's range.
/// </summary>
internal class SettingsNumericViewModel<T> : SettingsDataObjectBase<SettingsNumericView>
{
  private readonly INumericDataObject<T> _dataObject;
  private T _previous;

  public SettingsNumericViewModel(INumericDataObject<T> dataObject) : base(dataObject.DataEventBase)
  {
    _dataObject = dataObject;
    _previous = dataObject.Value;
    Title = SettingsName;
    if (!string.IsNullOrEmpty(dataObject.Unit))
      Unit = dataObject.Unit;
  }

  public string SettingsName => _dataObject.Name;

  public bool ShowSlider { get; set; }

  public string SettingsValue
  {
    get { return _dataObject.ValueAsString; }
    set
    {
      // Text is parsed in the current culture, so under a comma-decimal culture "1,5" gives 1.5.
      // Unparsable text re-raises the property so the box shows the stored value again.
      if (!double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, out var number))
      {
        // Text that is no number leaves the value as it was.
        NotifyOfPropertyChange(nameof(SettingsValue));
        return;
      }
      SetValue(number);
    }
  }

  public double SliderValue
  {
    get { return ToDouble(_dataObject.Value); }
    set { SetValue(value); }
  }

  public double SliderMinimum => ToDouble(_dataObject.MinValue);

  public double SliderMaximum => ToDouble(_dataObject.MaxValue);

  /// <summary>
  /// Steps by StepValue from the current value, then clamps. With range 0 to 10 and step 2, down
  /// from 1 gives -1, which is clamped to 0.
  /// </summary>
  public void DBtn() => SetValue(ToDouble(_dataObject.Value) - ToDouble(_dataObject.StepValue));

  public void UBtn() => SetValue(ToDouble(_dataObject.Value) + ToDouble(_dataObject.StepValue));

  protected override void DataEventSignalled()
  {
    NotifyOfPropertyChange(nameof(SettingsValue));
    NotifyOfPropertyChange(nameof(SliderValue));
  }

  public override void OnSetToDefault()
  {
    _previous = _dataObject.Value;
    IsUndoMenuItemEnabled = true;
    _dataObject.DataEventBase.SetToDefault();
  }

  public override void OnUndo()
  {
    _dataObject.Value = _previous;
    IsUndoMenuItemEnabled = false;
    DataEventSignalled();
  }

  public virtual string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }

  private void SetValue(double number)
  {
    // The old value is saved even when the clamp leaves nothing changed. ChangeType writes into T
    // with rounding to nearest, so with an int data object 2.6 becomes 3 and 2.5 becomes 2.
    number = Clamp(number, _dataObject.MinValue, _dataObject.MaxValue);
    _previous = _dataObject.Value;
    IsUndoMenuItemEnabled = true;
    _dataObject.Value = (T)Convert.ChangeType(number, typeof(T), CultureInfo.InvariantCulture);
    DataEventSignalled();
  }

  /// <summary>Keeps a number within min and max; a range of equal ends (none set) is no limit.</summary>
  internal static double Clamp<TV>(double number, TV min, TV max)
  {
    var low = ToDouble(min);
    var high = ToDouble(max);
    // Only a range whose low end is below its high end limits the number. With min 0 and max 0, 15
    // stays 15. A reversed range also limits nothing, which keeps Math.Clamp from throwing when
    // min exceeds max.
    if (low < high)
      number = Math.Clamp(number, low, high);
    return number;
  }

  internal static double ToDouble<TV>(TV value) => value == null ? 0 : Convert.ToDouble(value, CultureInfo.InvariantCulture);
}

/// <summary>
/// Settings row for a number shown in another form (TP) than it is stored (TU), through the
/// converter's delegates; with a delegate unset the value passes unchanged.
/// </summary>
internal class SettingsConvertedNumericViewModel<TP, TU> : SettingsDataObjectBase<SettingsConvertedNumericView>
  where TU : struct
{
  private readonly INumericDataObject<TU> _dataObject;
  private readonly ValueConverter<TP, TU> _converter;
  private TU _previous;

  public SettingsConvertedNumericViewModel(INumericDataObject<TU> dataObject, ValueConverter<TP, TU> converter) : base(dataObject.DataEventBase)
  {
    _dataObject = dataObject;
    _converter = converter ?? new ValueConverter<TP, TU>();
    _previous = dataObject.Value;
    Title = SettingsName;
    if (!string.IsNullOrEmpty(dataObject.Unit))
      Unit = dataObject.Unit;
  }

  public string SettingsName => _dataObject.Name;

  public bool ShowSlider { get; set; }

  public string SettingsValue
  {
    get
    {
      var presented = ToPresentation(_dataObject.Value);
      return _converter.ToPresentationString != null ? _converter.ToPresentationString(presented) : Convert.ToString(presented, CultureInfo.CurrentCulture);
    }
    set
    {
      TP presented;
      try
      {
        // Uses the converter's string delegate if set, else ChangeType in the current culture.
        // Only format, cast and overflow errors are caught; they leave the stored value unchanged
        // and re-raise the text.
        presented = _converter.ToPresentationFromString != null
          ? _converter.ToPresentationFromString(value)
          : (TP)Convert.ChangeType(value, typeof(TP), CultureInfo.CurrentCulture);
      }
      catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException)
      {
        NotifyOfPropertyChange(nameof(SettingsValue));
        return;
      }
      SetValue(ToUnderlying(presented));
    }
  }

  public double SliderValue
  {
    get { return SettingsNumericViewModel<TU>.ToDouble(ToPresentation(_dataObject.Value)); }
    // The slider's double is made a TP and then passed through ToUnderlying, the same path typed
    // text takes.
    set { SetValue(ToUnderlying((TP)Convert.ChangeType(value, typeof(TP), CultureInfo.InvariantCulture))); }
  }

  public void DBtn() => Step(-1);

  public void UBtn() => Step(1);

  protected override void DataEventSignalled()
  {
    NotifyOfPropertyChange(nameof(SettingsValue));
    NotifyOfPropertyChange(nameof(SliderValue));
  }

  public override void OnSetToDefault()
  {
    _previous = _dataObject.Value;
    IsUndoMenuItemEnabled = true;
    _dataObject.DataEventBase.SetToDefault();
  }

  public override void OnUndo()
  {
    _dataObject.Value = _previous;
    IsUndoMenuItemEnabled = false;
    DataEventSignalled();
  }

  public virtual string AutomationId { get { return SettingsName.Replace(" ", "").Replace(".", "") + "Id"; } }

  /// <summary>Steps the stored value by the data object's step.</summary>
  private void Step(int direction)
  {
    // Steps in stored units, not shown ones. A TU step of 1 moves the shown value by whatever
    // ToPresentation maps a change of 1 to.
    var number = SettingsNumericViewModel<TU>.ToDouble(_dataObject.Value) + direction * SettingsNumericViewModel<TU>.ToDouble(_dataObject.StepValue);
    SetValue((TU)Convert.ChangeType(number, typeof(TU), CultureInfo.InvariantCulture));
  }

  private void SetValue(TU value)
  {
    var number = SettingsNumericViewModel<TU>.Clamp(SettingsNumericViewModel<TU>.ToDouble(value), _dataObject.MinValue, _dataObject.MaxValue);
    _previous = _dataObject.Value;
    IsUndoMenuItemEnabled = true;
    _dataObject.Value = (TU)Convert.ChangeType(number, typeof(TU), CultureInfo.InvariantCulture);
    DataEventSignalled();
  }

  private TP ToPresentation(TU value) =>
    _converter.ToPresentation != null ? _converter.ToPresentation(value) : (TP)Convert.ChangeType(value, typeof(TP), CultureInfo.InvariantCulture);

  private TU ToUnderlying(TP value) =>
    _converter.ToUnderlying != null ? _converter.ToUnderlying(value) : (TU)Convert.ChangeType(value, typeof(TU), CultureInfo.InvariantCulture);
}
