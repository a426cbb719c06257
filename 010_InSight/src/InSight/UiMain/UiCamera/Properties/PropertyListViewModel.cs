/*
 * Edits a camera property whose allowed values form a list, shown as strings and stepped through
 * with increment and decrement. Two dictionaries translate between camera values and display
 * strings; they come from the caller or are rebuilt from the specification's ValueMapper on each
 * specification update. Each update rebuilds the visible list in ValueMapper order, recomputes the
 * current value's index and notifies bindings. When the current value is missing from the list,
 * the update is retried a few times on the UI thread. Increment and decrement write the
 * neighbouring entry, and their direction can be inverted.
 */
using Caliburn.Micro;
using P1.CameraSdk;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;

namespace InSight.UiMain.UiCamera.Properties;
using Camera = P1.CameraSdk.Camera;

internal class PropertyListViewModel : PropertyViewModel
{
  #region Constructors

  public PropertyListViewModel(
    IPreviewKeyboardHandler keyboardHandler,
    IWindowManager windowManager,
    Camera camera,
    uint propertyId,
    string? name = null,
    Dictionary<PropertyValue, string>? valueMap = null)
    : base(keyboardHandler, windowManager, camera, propertyId, name)
  {
    PropertyValueList = new List<string>();
    // Without a map, the strings are rebuilt from the specification on each update; a supplied map
    // stays fixed and limits the list to its own entries.
    if (valueMap == null)
    {
      _valueMapIsAuto = true;
      SetValueMap(new Dictionary<PropertyValue, string>());
    }
    else
    {
      _valueMapIsAuto = false;
      SetValueMap(valueMap);
    }

    ReadProperty();
  }

  protected override void SpecificationIsUpdated(bool isSpecificationValid)
  {
    // Resets the retry count for each update coming from the base class; retries call
    // OnSpecificationIsUpdated directly, so their count accumulates.
    _retryCount = 0;
    OnSpecificationIsUpdated(isSpecificationValid);
  }

  private void OnSpecificationIsUpdated(bool isSpecificationValid)
  {
    bool signalListChanged = false;
    _propertySpecification = _camera.PropertySpec(PropertyId);
    if (isSpecificationValid)
    {
      if (_valueMapIsAuto)
      {
        // In auto mode _valueToString is the same dictionary SetValueMap stored, so it is refilled
        // in place and the reverse map is rebuilt.
        _valueToString.Clear();
        foreach (var vmValue in _propertySpecification.ValueMapper)
        {
          _valueToString.Add(vmValue, vmValue.PresentationString ?? vmValue.ToString());
        }

        SetValueMap(_valueToString);
      }

      var temp = new List<string>();
      foreach (var value in _propertySpecification.ValueMapper)
      {
        // ValueMapper entries missing from the map are left out of the list.
        if (_valueToString.ContainsKey(value))
        {
          temp.Add(_valueToString[value]);
        }
      }

      // The list is replaced and announced only when its contents or order differ.
      signalListChanged = !ContainsSameItems(PropertyValueList, temp);
      if (signalListChanged)
      {
        PropertyValueList = temp;
      }

      var currentValueString = _propertySpecification.Value.PresentationString;
      if (!PropertyValueList.Contains(currentValueString))
      {
        Logger.LogInformation(
            "Current value {0} is not in the list of valid values for property {1}. Retry={2}",
            currentValueString, PropertyName, _retryCount);

        // The counter is incremented before the test, so there are at most three retries, each
        // about 170 ms after the last; the fourth miss logs a warning and continues.
        if (++_retryCount < 4)
        {
          // Retry on the UI thread after a short delay
          Task.Delay(170).ContinueWith(_ =>
              Execute.OnUIThread(() =>
                              OnSpecificationIsUpdated(true)));
          // Skips the index and binding refresh until the retry runs.
          return;
        }

        Logger.LogWarning($"Camera Property {_propertySpecification.Name} ({PropertyId}) seem to be inconsistent with a value not in the list of values");
      }
    }

    CalculateIndex();
    if (signalListChanged) NotifyOfPropertyChange(() => PropertyValueList);
    NotifyOfPropertyChange(() => PropertyValueAsText);
  }

  private void SetValueMap(Dictionary<PropertyValue, string> valueMap)
  {
    _valueToString = valueMap;
    _stringToValue = new Dictionary<string, PropertyValue>();
    foreach (var item in _valueToString)
    {
      if (_stringToValue.ContainsKey(item.Value))
      {
        // On duplicate strings the first value keeps the string, so later values that share it
        // cannot be chosen by text.
        Logger.LogInformation("Duplicate property presentation string {0} Property: {1} - we deal with it", item.Value, PropertyName);
      }
      else
      {
        _stringToValue.Add(item.Value, item.Key);
      }
    }
  }

  private bool IsValueAsStringValid(string text)
  {
    return _stringToValue.ContainsKey(text);
  }

  /// <summary>
  /// Order-sensitive, element-by-element comparison.
  /// </summary>
  private bool ContainsSameItems(List<string> left, List<string> right)
  {
    if (left.Count != right.Count)
    {
      return false;
    }

    for (int i = 0; i < left.Count; i++)
    {
      if (left[i] != right[i])
      {
        return false;
      }
    }

    return true;
  }

  protected override PropertyValue? TextToValue(string text)
  {
    if (_propertySpecification.ValueMapper == null)
    {
      return null;
    }

    // Text must be a display string in the map; unknown text makes the indexer throw
    // KeyNotFoundException.
    var cameraValue = _stringToValue[text];
    foreach (var item in _propertySpecification.ValueMapper)
    {
      if (item.Equals(cameraValue))
      {
        // Returns the ValueMapper entry equal to the mapped value, not the map key itself.
        return item;
      }
    }

    return null;
  }

  protected override string ValueToText(PropertyValue value)
  {
    if (_valueToString.ContainsKey(value))
    {
      return _valueToString[value];
    }

    // Values without a mapped string fall back to their PresentationString.
    return value.PresentationString;
  }

  #endregion Constructors

  #region Private methods

  /// <summary>
  /// The index is the current value's position in PropertyValueList, counted in ValueMapper order
  /// over the values present in _valueToString.
  /// </summary>
  private void CalculateIndex()
  {
    bool found = false;
    int count = 0;
    if (_isSpecificationValid)
    {
      var cameraValue = _propertySpecification.Value;
      if (cameraValue != null)
      {
        foreach (var item in _propertySpecification.ValueMapper)
        {
          if (!_valueToString.ContainsKey(item))
          {
            continue;
          }

          if (item.Equals(cameraValue))
          {
            found = true;
            break;
          }

          count++;
        }
      }
    }

    // For the list Low, Mid, High with value Mid, count is 1: the value is neither first nor last,
    // so both directions are enabled when writable.
    if (found)
    {
      _isFirstInList = count == 0;
      _isLastInList = count == (PropertyValueList.Count - 1);
      _index = count;
    }
    else
    {
      // A value not in the list gives index -1, so the next DoIncrement writes the first entry
      // while decrement stays disabled.
      _isFirstInList = true;
      _isLastInList = false;
      _index = -1;
    }


    NotifyOfPropertyChange(() => IncrementEnabled);
    NotifyOfPropertyChange(() => DecrementEnabled);
  }
  #endregion

  #region UI commands

  private void DoIncrement()
  {
    Logger.LogInformation("Increment");
    if (!_isSpecificationValid) return;

    // Stepping stops at the list ends; nothing is written past them.
    if (_index < PropertyValueList.Count - 1)
    {
      var newValue = TextToValue(PropertyValueList[_index + 1]);
      if (newValue != null)
      {
        WriteProperty(newValue);
      }
    }
  }

  private void DoDecrement()
  {
    Logger.LogInformation("Decrement");
    if (!_isSpecificationValid) return;

    if (_index > 0)
    {
      var newValue = TextToValue(PropertyValueList[_index - 1]);
      if (newValue != null)
      {
        WriteProperty(newValue);
      }
    }
  }

  public void Increment()
  {
    if (!_isSpecificationValid)
    {
      return;
    }

    // When inverted, Increment and Decrement swap their direction.
    if (_isIncrementDecrementInverted)
    {
      DoDecrement();
    }
    else
    {
      DoIncrement();
    }
  }

  public void Decrement()
  {
    if (!_isSpecificationValid)
    {
      return;
    }

    if (_isIncrementDecrementInverted)
    {
      DoIncrement();
    }
    else
    {
      DoDecrement();
    }
  }

  /// <summary>
  /// Hook for subclasses, called only after the inversion flag actually changes.
  /// </summary>
  protected virtual void OnIsIncrementDecrementInvertedChange()
  {
  }

  /// <summary>
  /// Matches text against the specification's PresentationStrings rather than the map strings.
  /// </summary>
  private bool IsValueValid(string text)
  {
    foreach (var item in _propertySpecification.ValueMapper)
    {
      if (item.PresentationString == text)
      {
        return true;
      }
    }

    Logger.LogInformation("String {0} is an invalid value", text);
    return false;
  }


  #endregion

  #region Data members
  private int _retryCount = 0;
  private bool _valueMapIsAuto;
  Dictionary<PropertyValue, string> _valueToString;
  Dictionary<string, PropertyValue> _stringToValue;
  /// <summary>
  /// Position of the current value in PropertyValueList, or -1 when it is not found.
  /// </summary>
  int _index;
  bool _isFirstInList = true;
  bool _isLastInList = true;
  bool _isIncrementDecrementInverted = false;
  #endregion

  #region Property accessors

   public List<string> PropertyValueList { get; private set; }

  public bool DecrementEnabled
  {
    // Inversion swaps which end of the list disables the button; both buttons also require
    // IsWritable.
    get { return _isIncrementDecrementInverted ? (!_isLastInList && IsWritable) : (!_isFirstInList && IsWritable); }
  }

  public bool IncrementEnabled
  {
    get { return _isIncrementDecrementInverted ? (!_isFirstInList && IsWritable) : (!_isLastInList && IsWritable); }
  }


  public bool IsIncrementDecrementInverted
  {
    get { return _isIncrementDecrementInverted; }
    set
    {
      // Set returns true only when the value changed, so the dependent properties are notified
      // only then.
      if (Set(ref _isIncrementDecrementInverted, value, nameof(IsIncrementDecrementInverted)))
      {
        NotifyOfPropertyChange(() => IncrementEnabled);
        NotifyOfPropertyChange(() => DecrementEnabled);
        OnIsIncrementDecrementInvertedChange();
      }
    }
  }

  #endregion
}
