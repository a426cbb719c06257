/*
 * Edits integer camera properties through a text box and a slider, on top of the shared text
 * property model. Text is parsed as a long for the four integer property types. Where the
 * specification has a range, the value is checked against MinValue and MaxValue, which otherwise
 * fall back to limits chosen by type. Valid typed text moves the slider without writing, while
 * moving the slider writes the property to the camera at once.
 */
using System.Windows;
using Caliburn.Micro;
using P1.CameraSdk;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;

namespace InSight.UiMain.UiCamera.Properties;
using Camera = P1.CameraSdk.Camera;

internal class PropertyIntViewModel : PropertyTextViewModel
{
  private long _sliderValue;
  bool _showSlider = true;
  long _sliderSmallChange = 1;
  long _sliderLargeChange = 10;

  #region Constructor
  public PropertyIntViewModel(
    IPreviewKeyboardHandler keyboardHandler,
    IWindowManager windowManager,
    Camera camera,
    uint propertyId) :
        base(keyboardHandler, windowManager, camera, propertyId)
  {
  }

  protected override void SpecificationIsUpdated(bool isSpecificationValid)
  {
    // Writes the field rather than SliderValue so that a specification refresh does not write the
    // value back to the camera; a missing integer reads as 0.
    _sliderValue = _propertySpecification.Value.IntValue.GetValueOrDefault();

    NotifyOfPropertyChange(() => SliderValue);

    SliderSmallChange = 1;
    // Both step sizes are reset to 1 on every specification update.
    SliderLargeChange = 1;
    // Read-only properties hide the slider.
    _showSlider = !_propertySpecification.ReadOnly;
    base.SpecificationIsUpdated(isSpecificationValid);
  }
  #endregion

  #region Private methods
  protected override PropertyValue? TextToValue(string text)
  {
    var value = TextToValueWithoutRangeCheck(text);
    if (value == null)
    {
      return null;
    }

    // IntValue is set here, because TextToValueWithoutRangeCheck only returns values it filled
    // from the parsed long.
    long v = value.IntValue.Value;
    if (HasRange())
    {
      // With range [0,100], the text "150" yields null.
      if (v < MinValue || v > MaxValue)
      {
        return null;
      }
    }

    return value;
  }

  protected override string ValueToText(PropertyValue value)
  {
    return value.ToString() ?? "** No property information **";
  }

  private PropertyValue? TextToValueWithoutRangeCheck(string text)
  {
    switch (_propertySpecification.Value.Type)
    {
      case PropertyType.PropInt32:
      case PropertyType.PropUInt32:
      case PropertyType.PropInt64:
      case PropertyType.PropUInt64:
        // long.TryParse uses the current culture; UInt64 text above long.MaxValue does not parse.
        if (long.TryParse(text, out var v))
        {
          var value = new PropertyValue(_propertySpecification.Value.Type) { IntValue = v };
          return value;
        }
        break;
      default:
        // Other property types are logged and give null.
        Logger.LogWarning("No support for property type {}", _propertySpecification.Value.Type.ToString());
        break;
    }

    return null;
  }

  public override bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
  {
    {
      var value = TextToValueWithoutRangeCheck(text);
      if (value == null)
      {
        return false;
      }

      long v = value.IntValue.Value;
      // The range is checked only on LostFocus or Any, so while the user types "1" on the way to
      // "15" in range [10,20], the text is not rejected.
      if ((validationType == TextBoxValidationAction.LostFocus) || (validationType == TextBoxValidationAction.Any))
      {
        if (HasRange())
        {
          if (v < MinValue || v > MaxValue)
          {
            if (showMessage)
            {
              ShowUserMessage("Write Property", @"Value ""{0}"" out of range [{1},{2}]", text, MinValue, MaxValue);
            }

            return false;
          }

        }
      }

      // Moves the slider through the field, so validation itself does not write to the camera.
      _sliderValue = v;
      NotifyOfPropertyChange(() => SliderValue);
    }

    return true;
  }

  private bool HasRange()
  {
    return _propertySpecification.Range != null && _propertySpecification.Range.Has;
  }
  #endregion

  #region Property accessors
  public long MinValue
  {
    get
    {
      // Type limits: Int32 uses int.MinValue, UInt32 and UInt64 use 0, and other types use
      // long.MinValue; a range minimum that holds an integer overrides them.
      long min = long.MinValue;
      switch (_propertySpecification.Value.Type)
      {
        case PropertyType.PropInt32:
          min = int.MinValue;
          break;
        case PropertyType.PropUInt32:
        case PropertyType.PropUInt64:
          min = 0;
          break;
      }

      if (HasRange())
      {
        return _propertySpecification.Range.Min.IntValue.GetValueOrDefault(min);
      }
      return min;
    }
  }

  public long MaxValue
  {
    get
    {
      // UInt32 is capped at int.MaxValue like Int32; other types use long.MaxValue unless a range
      // maximum overrides it.
      long max = long.MaxValue;
      switch (_propertySpecification.Value.Type)
      {
        case PropertyType.PropInt32:
        case PropertyType.PropUInt32:
          max = int.MaxValue;
          break;
      }

      if (HasRange())
      {
        return _propertySpecification.Range.Max.IntValue.GetValueOrDefault(max);
      }
      return max;
    }
  }

  public Visibility SliderVisibility
  {
    get
    {
      if (!_showSlider)
      {
        // Hidden keeps the slider's layout space, unlike Collapsed.
        return Visibility.Hidden;
      }

      return Visibility.Visible;
    }
  }

  public long SliderValue
  {
    get
    {
      return _sliderValue;
    }

    set
    {
      _sliderValue = value;
      // The setter updates the specification's value and writes it to the camera on every change,
      // then refreshes the slider and text bindings.
      _propertySpecification.Value.IntValue = value;
      WriteProperty(_propertySpecification.Value);
      NotifyOfPropertyChange(() => SliderValue);
      NotifyOfPropertyChange(() => PropertyValueAsText);
    }
  }

  public long SliderSmallChange
  {
    get => _sliderSmallChange;
    set
    {
      _sliderSmallChange = value;
      NotifyOfPropertyChange(() => SliderSmallChange);
    }
  }

  public long SliderLargeChange
  {
    get => _sliderLargeChange;
    set
    {
      _sliderLargeChange = value;
      NotifyOfPropertyChange(() => SliderLargeChange);
    }
  }
  #endregion
}
