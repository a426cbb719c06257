/*
 * Drives one dialog that restores, imports or exports groups of settings from a DataEventStorage,
 * with the mode chosen in the constructor. The constructor fills OptionList with one checkbox per
 * storage group, pre-checked from that group's default flag for the mode, and makes only the
 * matching action visible. Each action first requires at least one checked option. It then hands
 * the name-to-checked map to a DataEventStorageFile and reports the outcome in Message, switching
 * the close text from "Cancel" to "Close". A window hook also swallows non-client double-clicks.
 */
using Caliburn.Micro;
using InSight.Definitions;
using InSight.UiSettings.DataObjectSettings;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataEventStorage;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiTitleBar;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace InSight.UiSettings.ImportExport;

class ImportExportViewModel : UiWindow
{
  private DialogType _dialogType;
  private TriggerEvent _restoreWindowsEvent;
  /// <summary>
  /// Set only for Restore dialogs and null otherwise; OnRestoreToDefault checks this before
  /// signalling the window event.
  /// </summary>
  private OptionViewModel _restoreWindowsOption;
  private DataEventStorage _storage;

  public enum DialogType
  {
    Restore,
    Import,
    Export
  }

  public BindableCollection<OptionViewModel> OptionList { get; private set; } = [];
  public Visibility IsRestoreToDefaultEnabled { get; private set; } = Visibility.Hidden;
  public Visibility IsImportEnabled { get; private set; } = Visibility.Hidden;
  public Visibility IsExportEnabled { get; private set; } = Visibility.Hidden;


  string _message = "Result";
  string _closeText = "Cancel";
  string _popupWindowTitle = "";

  DataEventStorageFile _storageFile = new(Version.Major, Version.Minor, Version.Build);

  public ImportExportViewModel(DataEventStorage storage, DialogType dialogType, IPreviewKeyboardHandler keyboardHandler, TriggerEvent restoreWindowsEvent = null)
    : base(nameof(Window), dialogType.ToString(), keyboardHandler)
  {
    _storage = storage;
    _dialogType = dialogType;
    _restoreWindowsEvent = restoreWindowsEvent;
    switch (_dialogType)
    {
      case DialogType.Restore:
        IsRestoreToDefaultEnabled = Visibility.Visible;
        HeadlineText = "Select Groups of Settings to Restore:";
        _popupWindowTitle = Strings.Lookup("Message.Title", "Restore To Default");
        // Listed first and unchecked. It is not a storage group, but its name still goes into the
        // map passed to RestoreToDefault.
        _restoreWindowsOption = new OptionViewModel("Window Positions", "", false);
        OptionList.Add(_restoreWindowsOption);
        foreach (var item in _storage.GroupList)
          OptionList.Add(new OptionViewModel(item.Key, item.Value.Description, item.Value.IncludeInRestoreDefault));
        break;
      case DialogType.Import:
        IsImportEnabled = Visibility.Visible;
        HeadlineText = "Select Groups of Settings to Import:";
        _popupWindowTitle = Strings.Lookup("Message.Title", "Import");
        foreach (var item in _storage.GroupList)
          OptionList.Add(new OptionViewModel(item.Key, item.Value.Description, item.Value.IncludeInImportDefault));
        break;
      case DialogType.Export:
        IsExportEnabled = Visibility.Visible;
        HeadlineText = "Select Groups of Settings to Export:";
        _popupWindowTitle = Strings.Lookup("Message.Title", "Export");
        foreach (var item in _storage.GroupList)
          OptionList.Add(new OptionViewModel(item.Key, item.Value.Description, item.Value.IncludeInExportDefault));
        break;
    }
  }

  protected override void OnViewAttached(object view, object context)
  {
    base.OnViewAttached(view, context);
    // The window handle does not exist until SourceInitialized, so the hook is installed from that
    // event rather than here.
    if (view is ImportExportView window)
      window.SourceInitialized += myClass_SourceInitialized;
  }

  private void myClass_SourceInitialized(object sender, EventArgs e)
  {
    System.Windows.Interop.HwndSource.FromHwnd(new System.Windows.Interop.WindowInteropHelper(Window).Handle).AddHook(WndProc);
  }

  int WM_NCLBUTTONDBLCLK { get { return 0x00A3; } }

  IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
  {
    // Marking the message handled suppresses the default response to a double-click on the title
    // bar or border, such as maximizing. Every other message passes through.
    if (msg == WM_NCLBUTTONDBLCLK)
      handled = true;
    return IntPtr.Zero;
  }

  protected override System.Threading.Tasks.Task OnActivatedAsync(System.Threading.CancellationToken cancellationToken)
  {
    // Clears the initial "Result" text so each activation starts with an empty result line.
    Message = "";
    return base.OnActivatedAsync(cancellationToken);
  }

  protected override void OnViewLoaded(object view)
  {
    // TitleBar has a plain private setter, so its change is announced by hand.
    TitleBar = new TitleBarViewModel(this, () => TryCloseAsync(), false) { MinimizeButtonVisibility = Visibility.Hidden };
    NotifyOfPropertyChange(nameof(TitleBar));

    base.OnViewLoaded(view);
  }

  public void OnReturn()
  {
    TryCloseAsync();
  }

  /// <summary>
  /// Maps each option's name to its checked state. Dictionary.Add throws on a repeated key, so
  /// option names, including "Window Positions", must be unique.
  /// </summary>
  private Dictionary<string, bool> GetGroupList()
  {
    Dictionary<string, bool> groupList = [];

    foreach (var item in OptionList)
      groupList.Add(item.OptionName, item.IsEnabled);

    return groupList;
  }

  public string HeadlineText { get; private set; }

  /// <summary>
  /// Returns at the first checked option. Only when none is checked does it show the warning popup
  /// over this window.
  /// </summary>
  private bool IsAnyGroupSelected()
  {
    foreach (var item in OptionList)
    {
      if (item.IsEnabled)
        return true;
    }

    PopupMessage.Show(MessageNumber.NoMessageNumber, _popupWindowTitle, Strings.Lookup("Message.Message", "Please select at least one group"), Window, true);

    return false;
  }

  public void OnRestoreToDefault()
  {
    if (!IsAnyGroupSelected())
      return;

    // Window positions are restored through the event, apart from the group restore, and only when
    // their option is checked.
    if (_restoreWindowsOption != null && _restoreWindowsOption.IsEnabled)
      _restoreWindowsEvent.Signal();

    // Success and failure both switch the close text to "Close", because an attempt has been made.
    if (_storageFile.RestoreToDefault(_storage.DataEventList, GetGroupList()))
    {
      Message = "Settings successfully restored to default";
      CloseButton = "Close";
    }
    else
    {
      Message = "Restore to default failed";
      CloseButton = "Close";
    }
  }

  public void OnImport()
  {
    if (!IsAnyGroupSelected())
      return;

    // Read when Import is handled, before the file dialog opens, so F7 or F8 must be held at the
    // moment of the click.
    bool extendScope = Keyboard.IsKeyDown(Key.F7) || Keyboard.IsKeyDown(Key.F8);

    using (System.Windows.Forms.OpenFileDialog importDialog = new())
    {
      importDialog.FileName = "InSightSettings.set";
      importDialog.Title = "Import Settings";
      importDialog.Filter = "Settings file (*.set)|*.set";
      // Cancelling the dialog leaves Message and the close text unchanged.
      if (importDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
        return;

      string filePath = importDialog.FileName;

      if (_storageFile.Import(_storage.DataEventList, filePath, GetGroupList(), extendScope))  // import files
      {
        Message = "Settings successfully imported from:\n" + filePath;
        CloseButton = "Close";
      }
      else
      {
        Message = "Failed to import settings";
        CloseButton = "Close";
      }
    }
  }

  public void OnExport()
  {
    if (!IsAnyGroupSelected())
      return;

    using (System.Windows.Forms.SaveFileDialog exportDialog = new())
    {
      exportDialog.FileName = "InSightSettings.set";
      exportDialog.Title = "Export Settings";
      exportDialog.Filter = "Settings file (*.set)|*.set";
      exportDialog.FilterIndex = 0;
      // A file name typed without an extension gets ".set" appended.
      exportDialog.DefaultExt = "set";
      if (exportDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
        return;

      string filePath = exportDialog.FileName;

      if (_storageFile.Export(_storage.DataEventList, filePath, DataEventStorageFile.VersionEnforcement.EqualMajorLessOrEqualMinor, GetGroupList(), IncludeVersionItem: true))    // export files
      {
        Message = "Settings successfully exported to:\n" + filePath;
        CloseButton = "Close";
      }
      else
      {
        Message = "Failed to export settings";
        CloseButton = "Close";
      }
    }
  }

  #region Properties
  /// <summary>
  /// Starts as "Cancel" and becomes "Close" once any action has run.
  /// </summary>
  public string CloseButton
  {
    get { return _closeText; }
    set { Set(ref _closeText, value); }
  }

  public string Message
  {
    get { return _message; }
    set { Set(ref _message, value); }
  }

  public TitleBarViewModel TitleBar { get; private set; }
  

  #endregion
}
