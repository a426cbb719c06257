/*
 * Shows a window listing the fields of one camera property specification as label/value rows. The
 * constructor reads every string accessor once and stores the results in Items, so the rows show
 * the specification as it was when the window was built. Booleans appear as Yes/No, missing range
 * bounds as "-", and a non-empty value list adds one indented row per entry. OnViewLoaded installs
 * the custom title bar, and WndProc marks non-client double-clicks as handled once it is hooked
 * in.
 */
using Caliburn.Micro;
using P1.CameraSdk;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using P1WindowsFoundation.KeyboardManager;
using System.Windows.Interop;
using System.Windows;

namespace InSight.UiMain.UiCamera.Properties;

internal class PropertyInfoViewModel : UiWindow
{
  private PropertySpec _propertySpecification;

  #region Constructor
  /// <summary>
  /// The window title embeds the specification's name.
  /// </summary>
  public PropertyInfoViewModel(IPreviewKeyboardHandler keyboardHandler, PropertySpec propertySpecification) :
    base("PropertyInformation", $@"Property: {propertySpecification.Name}", keyboardHandler)
  {
    _propertySpecification = propertySpecification;
    Items = new BindableCollection<InfoItem>();

    Items.Add(new InfoItem("Id", PropertyId));
    Items.Add(new InfoItem("Name", PropertyName));
    Items.Add(new InfoItem("Type", PropertyType));
    Items.Add(new InfoItem("Value", PropertyValue));
    Items.Add(new InfoItem("Default", PropertyDefault));
    Items.Add(new InfoItem("Unit", PropertyUnit));
    Items.Add(new InfoItem("Description", PropertyDescription));
    Items.Add(new InfoItem("Group", PropertyGroup));
    Items.Add(new InfoItem("Display Index", PropertyDisplayIndex));
    Items.Add(new InfoItem("Display As Hex", PropertyDisplayAsHex));
    Items.Add(new InfoItem("Refresh Required", PropertyRefreshRequired));
    Items.Add(new InfoItem("Select Only (limit to list)", PropertySelectOnly));
    Items.Add(new InfoItem("Read Only", PropertyReadOnly));
    Items.Add(new InfoItem("Enabled", PropertyEnabled));
    Items.Add(new InfoItem("Access Level", PropertyUserLevel));
    Items.Add(new InfoItem("Has Range", PropertyHasRange));

    // Min and Max rows are added even without a range; their accessors then return "-".
    Items.Add(new InfoItem("  Min", PropertyMin));
    Items.Add(new InfoItem("  Max", PropertyMax));
    Items.Add(new InfoItem("List Size", PropertyValueListCount));
    // Each list row is labelled with the entry's ToString and shows its PresentationString.
    if (HasList())
    {
      foreach (var item in _propertySpecification.ValueMapper)
      {
        Items.Add(new InfoItem($@"  {item}", item.PresentationString));

      }
    }
  }
  #endregion

  #region Private UI command methods
  protected override void OnViewAttached(object view, object context)
  {
    base.OnViewAttached(view, context);
  }

  protected override void OnViewLoaded(object view)
  {
    // The title bar is set after the view has bound to this model, so the change is announced by
    // name for the binding to pick it up.
    TitleBar = new TitleBarViewModel(this, OnClose, closeOnly: false);
    this.NotifyOfPropertyChange("TitleBar");
    base.OnViewLoaded(view);
  }

  void SourceInitialized(object sender, EventArgs e)
  {
    // Finds the HwndSource behind the WPF window's handle; FromHwnd can return null, in which case
    // no hook is added.
    var hwndSource = HwndSource.FromHwnd(new WindowInteropHelper(base.Window).Handle);
    hwndSource?.AddHook(new HwndSourceHook(WndProc));
  }

  /// <summary>
  /// Win32 message for a mouse double-click in the non-client area, such as the caption bar.
  /// </summary>
  const int WM_NCLBUTTONDBLCLK = 0xA3;

  public TitleBarViewModel TitleBar { get; private set; }

  IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
  {
    if (msg == WM_NCLBUTTONDBLCLK)
    {
      // Marking the message handled keeps the default processing from running, which for a caption
      // double-click would maximize or restore the window.
      handled = true;
    }

    return IntPtr.Zero;
  }

  public void OnClose()
  {
    TryCloseAsync();
  }
  #endregion

  #region Private methods
  private bool HasRange()
  {
    // Range may be null; a present range counts only when its Has flag is set.
    return _propertySpecification.Range != null && _propertySpecification.Range.Has;
  }

  private bool HasList()
  {
    // A null or zero-length ValueMapper means there is no value list.
    return !(_propertySpecification.ValueMapper == null || _propertySpecification.ValueMapper.Length == 0);
  }
  #endregion

  #region Property accessors
  public string PropertyId { get => _propertySpecification.Id.ToString(); }
  public string PropertyName { get => _propertySpecification.Name; }
  public string PropertyType { get => _propertySpecification.Value.Type.ToString(); }
  public string PropertyDefault { get => _propertySpecification.Default.ToString(); }
  public string PropertyValue { get => _propertySpecification.Value.ToString(); }
  public string PropertyUnit { get => _propertySpecification.UnitString; }
  public string PropertyDescription { get => _propertySpecification.Description; }
  public string PropertyGroup { get => _propertySpecification.GroupName; }
  public string PropertyDisplayIndex { get => _propertySpecification.DisplayIndex.ToString(); }
  public string PropertyDisplayAsHex { get => _propertySpecification.DisplayAsHex ? "Yes" : "No"; }
  public string PropertyRefreshRequired { get => _propertySpecification.RefreshRequired ? "Yes" : "No"; }
  public string PropertySelectOnly { get => _propertySpecification.SelectOnly ? "Yes" : "No"; }
  public string PropertyEnabled { get => _propertySpecification.Enabled ? "Yes" : "No"; }
  public string PropertyReadOnly { get => _propertySpecification.ReadOnly ? "Yes" : "No"; }
  public string PropertyUserLevel { get => _propertySpecification.UserLevel.ToString(); }
  public string PropertyHasRange { get => HasRange() ? "Yes" : "No"; }
  public string PropertyMin { get => HasRange() ? _propertySpecification.Range.Min.ToString() : "-"; }
  public string PropertyMax { get => HasRange() ? _propertySpecification.Range.Max.ToString() : "-"; }
  /// <summary>
  /// Reports "0" rather than "-" when there is no list.
  /// </summary>
  public string PropertyValueListCount { get => HasList() ? _propertySpecification.ValueMapper.Length.ToString() : "0"; }

  public IObservableCollection<InfoItem> Items { get; set; }
  #endregion
}
public class InfoItem
{
  /// <summary>
  /// A colon is appended to the label, so "Id" is shown as "Id:".
  /// </summary>
  public InfoItem(string name, string value)
  {
    Name = name + ":";
    Value = value;
  }

  public string Name { get; set; }
  public string Value { get; set; }
}
