/*
 * A settings screen view model that exposes user-interface and camera settings as bindable
 * properties. Each bool property reads and writes the Data of an item in one of two shared event
 * groups, so the view model keeps no copy of the values. Changes made elsewhere come back as data
 * events: the constructor subscribes every item through one DataEventDispatcher keyed by EventId,
 * and HandleDataEvent turns each event into a property-change notification. Restore methods reset
 * single items to their defaults. Two capture-interval text boxes are filtered on each keystroke
 * to unsigned integers, range-checked, written back rounded down to whole hundreds of
 * milliseconds, and colored to show whether they are valid.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.EventGroups;
using InSight.EventHandlers;
using InSight.UiMain.UiCamera.Properties;
using InSight.UiSettings.ImportExport;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataObjects;
using P1WindowsFoundation.KeyboardManager;
using IWindowManager = Caliburn.Micro.IWindowManager;
using Strings = P1Infrastructure.Localization.Strings;
using Window = System.Windows.Window;
using WindowStartupLocation = System.Windows.WindowStartupLocation;

namespace InSight.UiMain.UiSettingsView;

/// <summary>
/// As IDataEventHandler it receives the subscribed change events of both event groups in
/// HandleDataEvent.
/// </summary>
internal class SettingsViewModel : MainWindowContents, IDataEventHandler
{
    /// <summary>
    /// The label texts below are looked up once, in the "Generic" localization group, when the view
    /// model is constructed; the ones with setters raise no change notification when assigned.
    /// </summary>
    public string ShowResourceMonText { get; set; } = Strings.Lookup("Generic", "Show resource monitor");

    public string AutoProcessText { get; set; } = Strings.Lookup("Generic", "Auto-process images on file-drop");

    #region GpsTimeOptions

    /// <summary>
    /// Item order matters: GpsTimeOptionsIndex maps index 0 to GPS time (GpsTimeIsUTC false) and
    /// index 1 to UTC (true), so reordering this list would invert the setting shown.
    /// </summary>
    public List<string> GpsTimeOptions { get; } = new() { "GPS", "UTC" };

    public string GpsTimeOptionLabel { get; set; } =
        Strings.Lookup("Generic", "GPS WeekSeconds in metadata might be UTC:");

    #endregion

    public string AutoCreatePreviewsText { get; set; } = Strings.Lookup("Generic",
        "Automatically create previews");

    public string ProcessTypeText { get; set; } = Strings.Lookup("Generic", "Image Processor:");

    public string UseDistributedProcessingText { get; } =
        Strings.Lookup("Generic", "Use separate process for processing");

    public string KeepAutoExposureImagesText { get; } =
        Strings.Lookup("Generic", "Keep auto exposure images in list");

    public string EnableImageIdLogText { get; } = Strings.Lookup("Generic", "Enable ImageID Log");

    public string EnableExifLogText { get; } = Strings.Lookup("Generic", "Enable EXIF Log");

    public string EnableNoGpsAlarmText { get; } = Strings.Lookup("Generic", "Alarm if image has no GPS data");

    public string EnableHwSynchronizationText { get; } = Strings.Lookup("Generic", "Enable Hardware Synchronization");

    public string OpenHwSynchronizationDialogText { get; } =
        Strings.Lookup("Generic", "Setup Hardware Synchronization...");

    public string IsoInvertedText { get; } = Strings.Lookup("Generic", "ISO: Invert +/-");

    public string AvInvertedText { get; } = Strings.Lookup("Generic", "AV: Invert +/-");

    public string TvInvertedText { get; } = Strings.Lookup("Generic", "TV: Invert +/-");

    public string ExposureCompensationInvertedText { get; } =
        Strings.Lookup("Generic", "Exposure Compensation: Invert +/-");

    public string ShowShortCutsText { get; } = Strings.Lookup("Generic", "Show shortcuts when no images loaded");

    public string IntervalMinText { get; } = Strings.Lookup("Generic", "Interval Trig, Min. value (ms):");
    public string IntervalMaxText { get; } = Strings.Lookup("Generic", "Interval Trig, Max. value (ms):");

    public string SavePreviewsText { get; set; } =
        Strings.Lookup("Generic", "Save created previews as JPEGs");

    public string RestoreToDefaultText { get; set; } = Strings.Lookup("Generic", "Restore to Default");

    public string UserInterfaceText { get; set; } = Strings.Lookup("Generic", "User Interface");

    public string ProgramText { get; set; } = Strings.Lookup("Generic", "Program");

    public string CameraControlText { get; set; } = Strings.Lookup("Generic", "Camera Control");


    /// <summary>
    /// Each member's integer value is the client id passed to Subscribe in the constructor and
    /// switched on in HandleDataEvent; a new setting needs both a subscription and a case, or
    /// changes made to it elsewhere never reach the view.
    /// </summary>
    private enum EventId
    {
        kResourceMonitor,
        kShowShortCuts,
        kAutoDrop,
        kAutomaticallyCreatePreviews,
        kSaveCreatedPreviewsAsJpegs,
        kProcessType,
        kIsCudaUsed,
        kUseDistributedProcessing,
        kKeepAutoExposureImages,
        kEnableImageIdLog,
        kEnableExifLog,
        kEnableNoGpsAlarm,
        kGpsTimeIsUTCChanged,
        kEnableHwSynchronization,
        kIsoInvertedChanged,
        kAvInvertedChanged,
        kTvInvertedChanged,
        kExposureCompensationChanged,
    };

    /// <summary>
    /// Wraps the ProcessType item so the view can show and pick the enum as strings through
    /// ProcessTypeName, ProcessTypeList and ProcessTypeValue.
    /// </summary>
    private EnumListDataObject<UiConfigurationEventGroup.ImageSdkProcessType> _processTypeDataObject;


    readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
    private readonly CameraEventGroup _cameraEventGroup;

    private readonly IWindowManager _windowManager;

    /// <summary>
    /// Routes every subscribed change event to HandleDataEvent with its EventId as client id, using
    /// the dispatcher current on the constructing thread at Normal priority.
    /// </summary>
    readonly DataEventDispatcher _dataEventDispatcher;
    
    /// <summary>
    /// Supplied by the owner and run by OnOpenHwSynchronizationDialog; a null action makes that
    /// command do nothing.
    /// </summary>
    private readonly Action _openHwSynchronizationDialog;
    /// <summary>
    /// Captured from the first validated text box's Foreground, so a valid value restores the box's
    /// own color rather than a fixed brush.
    /// </summary>
    protected Brush? _textColorNormal;

    protected Brush? _textColorError = new SolidColorBrush(Colors.Red);

    public SettingsViewModel(string title, Action<string, List<KeyList>> addLocalKeys, Action<string> removeLocalKeys, Action openHwSynchronizationDialog,  ProgramOptions programOptions, UiConfigurationEventGroup uiConfigurationEventGroup, CameraEventGroup cameraEventGroup,
        IPreviewKeyboardHandler keyboardHandler, P1Infrastructure.DataEventStorage.DataEventStorage storage, IWindowManager windowManager) : base(title, null, addLocalKeys, removeLocalKeys)
    {
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
        _cameraEventGroup = cameraEventGroup;
        // A missing camera group is replaced by a fresh one, so the camera properties below, which
        // dereference the field without a null check, can always be read.
        if (_cameraEventGroup == null) _cameraEventGroup = new CameraEventGroup();
        _openHwSynchronizationDialog = openHwSynchronizationDialog;
        _windowManager = windowManager;
        _dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);

        // Subscriptions must use the same EventId values that HandleDataEvent switches on: the
        // configuration items come first, then the camera items.
        _uiConfigurationEventGroup.ResourceMonitorVisibility.Subscribe(_dataEventDispatcher, (int) EventId.kResourceMonitor);
        _uiConfigurationEventGroup.ShowShortCuts.Subscribe(_dataEventDispatcher, (int) EventId.kShowShortCuts);        
        _uiConfigurationEventGroup.AutoProcessOnDrop.Subscribe(_dataEventDispatcher, (int) EventId.kAutoDrop);
        _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Subscribe(_dataEventDispatcher,  (int) EventId.kAutomaticallyCreatePreviews);
        _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Subscribe(_dataEventDispatcher, (int) EventId.kSaveCreatedPreviewsAsJpegs);
        _uiConfigurationEventGroup.ProcessType.Subscribe(_dataEventDispatcher, (int) EventId.kProcessType);
        _uiConfigurationEventGroup.IsCudaUsed.Subscribe(_dataEventDispatcher, (int) EventId.kIsCudaUsed);
        _uiConfigurationEventGroup.UseDistributedProcessing.Subscribe(_dataEventDispatcher, (int) EventId.kUseDistributedProcessing);
        if (_cameraEventGroup != null)
        {
            _cameraEventGroup.KeepAutoExposureImages.Subscribe(_dataEventDispatcher, (int) EventId.kKeepAutoExposureImages);
            _cameraEventGroup.EnableImageIdLog.Subscribe(_dataEventDispatcher, (int) EventId.kEnableImageIdLog);
            _cameraEventGroup.EnableExifLog.Subscribe(_dataEventDispatcher, (int) EventId.kEnableExifLog);
            _cameraEventGroup.EnableNoGpsAlarm.Subscribe(_dataEventDispatcher, (int) EventId.kEnableNoGpsAlarm);
            _cameraEventGroup.EnableHwSynchronization.Subscribe(_dataEventDispatcher, (int) EventId.kEnableHwSynchronization);
            _cameraEventGroup.GpsTimeIsUTC.Subscribe(_dataEventDispatcher, (int) EventId.kGpsTimeIsUTCChanged);
            _cameraEventGroup.InvertIsoControl.Subscribe(_dataEventDispatcher, (int) EventId.kIsoInvertedChanged);
            _cameraEventGroup.InvertAvControl.Subscribe(_dataEventDispatcher, (int) EventId.kAvInvertedChanged);
            _cameraEventGroup.InvertTvControl.Subscribe(_dataEventDispatcher, (int) EventId.kTvInvertedChanged);
            _cameraEventGroup.InvertExposureCompensationControl.Subscribe(_dataEventDispatcher, (int) EventId.kExposureCompensationChanged);
        }

        // The display name given here is what ProcessTypeName returns; the object reads and writes
        // the ProcessType item itself.
        _processTypeDataObject = new EnumListDataObject<UiConfigurationEventGroup.ImageSdkProcessType>("Use CUDA", _uiConfigurationEventGroup.ProcessType);
        
        new RestoreWindowsPlacesEventHandler(_uiConfigurationEventGroup);
        // The restore dialog is created once here and reused by every OnRestore call; it gets the
        // storage, the keyboard handler and the RestoreWindowsPlaces item.
        RestoreViewModel = new ImportExportViewModel(storage, ImportExportViewModel.DialogType.Restore, keyboardHandler, uiConfigurationEventGroup.RestoreWindowsPlaces);

        // These flags are fixed for the lifetime of the view model. IsCameraControlVisible and
        // IsIXTrigger both follow EnableAerial.
        IsCameraControlVisible = programOptions.EnableAerial;
        IsAutoProcessVisible = programOptions.EnableProcessing;
        IsIXTrigger = programOptions.EnableAerial;
    }


    /// <summary>
    /// Called for key events on a text box. On Enter it pushes the box's current Text into its
    /// bound source property at once, so the value is committed without leaving the box. Other keys
    /// are ignored, as is any context without a TextBox source and KeyEventArgs.
    /// </summary>
    public void TextBoxEnterUpdate(ActionExecutionContext context)
    {
        var keys = context.EventArgs as KeyEventArgs;
        var textBox = context.Source as TextBox;
        if ((textBox == null) || (keys == null))
            return;

        if (keys.Key == Key.Enter)
        {
            DependencyProperty property = TextBox.TextProperty;
            var exp = BindingOperations.GetBindingExpression(textBox, property);
            exp?.UpdateSource();
        }
    }

    /// <summary>
    /// Accepts text only when it parses as an unsigned integer from IntervalMinMsMin to
    /// IntervalMinMsMax (200 to 5000). A valid value is also written to IntervalMinMs, which rounds
    /// down to whole hundreds: "1250" returns true and stores 1200, while "150" or "abc" return
    /// false and store nothing. The validationType and showMessage arguments do not affect the
    /// result.
    /// </summary>
    public bool IsTextBoxMinTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
    {
        if (UInt32.TryParse(text, out uint value))
            if (value >= IntervalMinMsMin && value <= IntervalMinMsMax)
            {
                // The comparison uses the unrounded value, so "1250" against a stored 1200 still
                // assigns, and the setter stores 1200 again.
                if (IntervalMinMs != value)
                    IntervalMinMs = value;
                return true;
            }

        return false;
    }

      /// <summary>
      /// Works like the minimum check but over 5000 to 60000 and writes IntervalMaxMs. 5000 is
      /// valid for both boxes, so the minimum may equal the maximum.
      /// </summary>
      public bool IsTextBoxMaxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
    {
        if (UInt32.TryParse(text, out uint value))
            if (value >= IntervalMaxMsMin && value <= IntervalMaxMsMax)
            {
                if (IntervalMaxMs != value)
                    IntervalMaxMs = value;
                return true;
            }

        return false;
    }
    
    /// <summary>
    /// Handles text input before the box accepts it. It builds the text that would result from
    /// inserting the typed characters at the caret, and blocks the input by marking the event
    /// handled when that text is not an unsigned integer. For example, "12" with the caret after
    /// "1" and "a" typed gives "1a2", which fails to parse, so the key is dropped.
    /// </summary>
    public virtual void TextBoxValidationReject(ActionExecutionContext context)
    {
        var textBox = context.Source as TextBox;
        if (textBox == null)
            return;
        var keys = context.EventArgs as TextCompositionEventArgs;
        if (keys == null)
            return;

        string text;
        if (textBox.CaretIndex == textBox.Text.Length)
            text = textBox.Text + keys.Text;
        else
            text = textBox.Text.Substring(0, textBox.CaretIndex) + keys.Text + textBox.Text.Substring(textBox.CaretIndex);

        // Only the parse matters here, not the range; the range is checked in
        // TextBoxValidationColor, so "99999" can be typed but is colored as invalid.
        bool accepted = UInt32.TryParse(text, out _);
        if (accepted)
            keys.Handled = false;
        else
            keys.Handled = true;

        return;
    }

    /// <summary>
    /// Validates the box chosen by its Name and colors it: a valid value keeps the original
    /// foreground and an invalid one turns red. Because the validators store valid values, this
    /// call also updates the interval settings as the user types.
    /// </summary>
    public virtual void TextBoxValidationColor(ActionExecutionContext context)
    {
        var textBox = context.Source as TextBox;
        if (textBox == null)
            return;

        bool isValid = false;
        // Dispatch depends on the TextBox Name in the view matching these strings exactly; a box
        // with any other name always gets the error color because isValid stays false.
        if (textBox.Name == "IntervalMinText")
        {
            isValid = IsTextBoxMinTextValid(textBox.Text, TextBoxValidationAction.Color);
        }
        else if (textBox.Name == "IntervalMaxText")
        {
            isValid = IsTextBoxMaxTextValid(textBox.Text, TextBoxValidationAction.Color);
        }

        // Saved only once, before the first color change, so the red brush is never taken for the
        // normal color.
        if (_textColorNormal == null)
            _textColorNormal = textBox.Foreground;

        if (isValid)
            textBox.Foreground = _textColorNormal;
        else
            textBox.Foreground = _textColorError;
    }

    /// <summary>
    /// Runs through the dispatcher for every subscribed event. It ignores the event payload and
    /// only tells the view to re-read the property backed by that item, whose getter then fetches
    /// the current Data.
    /// </summary>
    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
        switch ((EventId) clientId)
        {
            case EventId.kResourceMonitor:
                NotifyOfPropertyChange(() => ShowResourceMonitor);
                break;
            case EventId.kShowShortCuts:
                NotifyOfPropertyChange(() => ShowShortCuts);
                break;
            case EventId.kAutoDrop:
                NotifyOfPropertyChange(() => AutoProcess);
                break;
            case EventId.kAutomaticallyCreatePreviews:
                NotifyOfPropertyChange(() => AutomaticallyCreatePreviews);
                break;
            case EventId.kSaveCreatedPreviewsAsJpegs:
                NotifyOfPropertyChange(() => SaveCreatedPreviewsAsJpegs);
                break;
            case EventId.kProcessType:
                NotifyOfPropertyChange(() => ProcessTypeValue);
                break;   
            // The CUDA flag feeds the status text, not the process type selection, so only
            // ProcessTypeStatusText is refreshed.
            case EventId.kIsCudaUsed:
                NotifyOfPropertyChange(() => ProcessTypeStatusText);
                break;   
            case EventId.kUseDistributedProcessing:
                NotifyOfPropertyChange(() => UseDistributedProcessing);
                break;
            case EventId.kKeepAutoExposureImages:
                NotifyOfPropertyChange(() => KeepAutoExposureImages);
                break;
            case EventId.kEnableImageIdLog:
                NotifyOfPropertyChange(() => EnableImageIdLog);
                break;
            case EventId.kEnableExifLog:
                NotifyOfPropertyChange(() => EnableExifLog);
                break;
            case EventId.kEnableNoGpsAlarm:
                NotifyOfPropertyChange(() => EnableNoGpsAlarm);
                break;
            case EventId.kEnableHwSynchronization:
                NotifyOfPropertyChange(() => EnableHwSynchronization);
                break;
            // These four ids are subscribed in the constructor, so external changes to the
            // invert settings refresh the view through this path.
            case EventId.kIsoInvertedChanged:
                NotifyOfPropertyChange(() => IsoInverted);
                break;
            case EventId.kAvInvertedChanged:
                NotifyOfPropertyChange(() => AvInverted);
                break;
            case EventId.kTvInvertedChanged:
                NotifyOfPropertyChange(() => TvInverted);
                break;
            case EventId.kExposureCompensationChanged:
                NotifyOfPropertyChange(() => ExposureCompensationInverted);
                break;
            case EventId.kGpsTimeIsUTCChanged:
                NotifyOfPropertyChange(() => GpsTimeOptionsIndex);
                break;
            default:
                break;
        }
    }

    
    /// <summary>
    /// Shows the restore dialog built in the constructor through the window manager passed in.
    /// </summary>
    public void OnRestore()
    {
        OpenWindowWithModel(RestoreViewModel, _windowManager);
    }

    /// <summary>
    /// Each Restore method resets one stored setting to its default and raises no change
    /// notification itself; any refresh of the view comes from the matching subscribed event in
    /// HandleDataEvent.
    /// </summary>
    public void RestoreResourceMonitor()
    {
        _uiConfigurationEventGroup.ResourceMonitorVisibility.SetToDefault();
    }

    public void RestoreUseDistributedProcessing()
    {
        _uiConfigurationEventGroup.UseDistributedProcessing.SetToDefault();
    }

    public void RestoreProcessType()
    {
        _uiConfigurationEventGroup.ProcessType.SetToDefault();
    }
    public void RestoreShowShortCuts()
    {
        _uiConfigurationEventGroup.ShowShortCuts.SetToDefault();
    }

    /// <summary>
    /// The null-conditional calls in the camera Restore methods always reach the item, because the
    /// constructor always assigns a camera group.
    /// </summary>
    public void RestoreEnableHwSynchronization()
    {
        _cameraEventGroup?.EnableHwSynchronization.SetToDefault();
    }

    public void RestoreIsoInverted()
    {
        _cameraEventGroup?.InvertIsoControl.SetToDefault();
    }

    public void RestoreAvInverted()
    {
        _cameraEventGroup?.InvertAvControl.SetToDefault();
    }

    public void RestoreTvInverted()
    {
        _cameraEventGroup?.InvertTvControl.SetToDefault();
    }

    public void RestoreExposureCompensationInverted()
    {
        _cameraEventGroup?.InvertExposureCompensationControl.SetToDefault();
    }
    
    public void OnOpenHwSynchronizationDialog()
    {
        _openHwSynchronizationDialog?.Invoke();
    }
    
    public void OnProcessTypePreview()
    {
    }

    /// <summary>
    /// Like the other bool settings, this reads and writes the shared item's Data directly. The
    /// setter raises no notification, so the view is refreshed through that item's subscribed
    /// change event.
    /// </summary>
    public bool ShowResourceMonitor
    {
        get => _uiConfigurationEventGroup.ResourceMonitorVisibility.Data;
        set => _uiConfigurationEventGroup.ResourceMonitorVisibility.Data = value;
    }

    public void RestoreAutoProcess()
    {
        _uiConfigurationEventGroup.AutoProcessOnDrop.SetToDefault();
    }

    public bool AutoProcess
    {
        get => _uiConfigurationEventGroup.AutoProcessOnDrop.Data;
        set => _uiConfigurationEventGroup.AutoProcessOnDrop.Data = value;
    }

    /// <summary>
    /// Set once in the constructor from ProgramOptions.EnableProcessing; later assignments raise no
    /// change notification.
    /// </summary>
    public bool IsAutoProcessVisible { get; set; }

    public void RestoreAutomaticallyCreatePreviews()
    {
        _uiConfigurationEventGroup.AutomaticallyCreatePreviews.SetToDefault();
    }

    public void RestoreKeepAutoExposureImages()
    {
        _cameraEventGroup?.KeepAutoExposureImages.SetToDefault();
    }

    public void RestoreEnableImageIdLog()
    {
        _cameraEventGroup?.EnableImageIdLog.SetToDefault();
    }

    public void RestoreEnableExifLog()
    {
        _cameraEventGroup?.EnableExifLog.SetToDefault();
    }

    public void RestoreEnableNoGpsAlarm()
    {
        _cameraEventGroup?.EnableNoGpsAlarm.SetToDefault();
    }


    public void RestoreGpsTimeIsUTC()
    {
        _cameraEventGroup?.GpsTimeIsUTC.SetToDefault();
    }


    #region GpsTimeOptions


    /// <summary>
    /// Maps the bool GpsTimeIsUTC to an index into GpsTimeOptions: true gives 1 ("UTC") and false
    /// gives 0 ("GPS").
    /// </summary>
    public int GpsTimeOptionsIndex
    {
        get => _cameraEventGroup.GpsTimeIsUTC.Data ? 1 : 0;
        set
        {
            // Values other than 0 or 1 leave the setting unchanged, but the notification below
            // still fires, so the view re-reads the property and shows the stored option again.
            switch (value)
            {
                case 0:
                    _cameraEventGroup.GpsTimeIsUTC.Data = false;
                    break;
                case 1:
                    _cameraEventGroup.GpsTimeIsUTC.Data = true;
                    break;
            }

            NotifyOfPropertyChange(() => GpsTimeOptionsIndex);
        }
    }
    #endregion

    public bool AutomaticallyCreatePreviews
    {
        get => _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Data;
        set => _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Data = value;
    }

    public void RestoreSaveCreatedPreviewsAsJpegs()
    {
        _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.SetToDefault();
    }

    public bool SaveCreatedPreviewsAsJpegs
    {
        get => _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Data;
        set => _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Data = value;
    }

    public string ProcessTypeName => _processTypeDataObject.Name;

    public List<string> ProcessTypeList => _processTypeDataObject.ValueAsStringList;

    /// <summary>
    /// Reads and writes the process type in its string form. The setter notifies at once, and the
    /// ProcessType change event can notify again through HandleDataEvent.
    /// </summary>
    public string ProcessTypeValue
    {
        get => _processTypeDataObject.ValueAsString;
        set
        {
            _processTypeDataObject.ValueAsString = value;
            NotifyOfPropertyChange(nameof(ProcessTypeValue));
        }
    }
    /// <summary>
    /// Read from IsCudaUsed, not from the selected process type; the two returned strings are fixed
    /// rather than looked up through Strings.
    /// </summary>
    public string ProcessTypeStatusText
    {
        get
        {
            if (_uiConfigurationEventGroup.IsCudaUsed.Data)
                return "Using CUDA";

            return "Using CPU";
        }
    }
    

    public bool UseDistributedProcessing
    {
        get => _uiConfigurationEventGroup.UseDistributedProcessing.Data;
        set => _uiConfigurationEventGroup.UseDistributedProcessing.Data = value;
    }

    /// <summary>
    /// The camera properties dereference _cameraEventGroup without a check and rely on the
    /// constructor never leaving it null.
    /// </summary>
    public bool KeepAutoExposureImages
    {
        get => _cameraEventGroup.KeepAutoExposureImages.Data;
        set => _cameraEventGroup.KeepAutoExposureImages.Data = value;
    }

    public bool EnableImageIdLog
    {
        get => _cameraEventGroup.EnableImageIdLog.Data;
        set => _cameraEventGroup.EnableImageIdLog.Data = value;
    }

    public bool EnableExifLog
    {
        get => _cameraEventGroup.EnableExifLog.Data;
        set => _cameraEventGroup.EnableExifLog.Data = value;
    }

    public bool EnableNoGpsAlarm
    {
        get => _cameraEventGroup.EnableNoGpsAlarm.Data;
        set => _cameraEventGroup.EnableNoGpsAlarm.Data = value;
    }

    public bool EnableHwSynchronization
    {
        get => _cameraEventGroup.EnableHwSynchronization.Data;
        set => _cameraEventGroup.EnableHwSynchronization.Data = value;
    }

    public bool IsoInverted
    {
        get => _cameraEventGroup.InvertIsoControl.Data;
        set => _cameraEventGroup.InvertIsoControl.Data = value;
    }

    public bool AvInverted
    {
        get => _cameraEventGroup.InvertAvControl.Data;
        set => _cameraEventGroup.InvertAvControl.Data = value;
    }

    public bool TvInverted
    {
        get => _cameraEventGroup.InvertTvControl.Data;
        set => _cameraEventGroup.InvertTvControl.Data = value;
    }

    public bool ExposureCompensationInverted
    {
        get => _cameraEventGroup.InvertExposureCompensationControl.Data;
        set => _cameraEventGroup.InvertExposureCompensationControl.Data = value;
    }
    
    public bool ShowShortCuts
    {
        get => _uiConfigurationEventGroup.ShowShortCuts.Data;
        set => _uiConfigurationEventGroup.ShowShortCuts.Data = value;
    }

    public bool IsCameraControlVisible { get; }
    
    public bool IsIXTrigger { get; }

    /// <summary>
    /// The setter truncates to a multiple of 100 ms by integer division: 1250 / 100 = 12, then 12 *
    /// 100 = 1200 is stored. It then notifies the view, because the stored value can differ from
    /// what was typed.
    /// </summary>
    public UInt32 IntervalMinMs
    {
        get => _cameraEventGroup.CaptureIntervalMinMs.Data;
        set
        {
            value /= 100;
            value *= 100;
            _cameraEventGroup.CaptureIntervalMinMs.Data = value;
            NotifyOfPropertyChange(() => IntervalMinMs);
        }
    }

    /// <summary>
    /// Same truncation as IntervalMinMs; for example, 59999 is stored as 59900.
    /// </summary>
    public UInt32 IntervalMaxMs
    {
        get => _cameraEventGroup.CaptureIntervalMaxMs.Data;
        set
        {
            value /= 100;
            value *= 100;
            _cameraEventGroup.CaptureIntervalMaxMs.Data = value;
            NotifyOfPropertyChange(() => IntervalMaxMs);
        }
    }
    
    /// <summary>
    /// These are the bounds checked by IsTextBoxMinTextValid and IsTextBoxMaxTextValid. All are
    /// multiples of 100, so a value that passes the check stays in range after rounding down (5050
    /// in the maximum box becomes 5000).
    /// </summary>
    public UInt32 IntervalMinMsMin => 200;

    public UInt32 IntervalMinMsMax => 5000;

    public UInt32 IntervalMaxMsMin => 5000;

    public UInt32 IntervalMaxMsMax => 60000;

    /// <summary>
    /// Both slider steps equal the 100 ms granularity that the interval setters round to.
    /// </summary>
    public UInt32 IntervalSliderSmallChange => 100;

    public UInt32 IntervalSliderLargeChange => 100;

    public ImportExportViewModel RestoreViewModel { get; }

}
