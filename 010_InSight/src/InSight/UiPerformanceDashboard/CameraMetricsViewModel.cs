/*
 * Holds one camera's row of dashboard figures. RefreshMetrics copies counters and timings from a
 * CaptureMetrics object into notifying properties, then grades queue depth, average save time and
 * average trigger latency against fixed thresholds, giving each a status text and a colour brush.
 * Nothing is copied on construction, so values stay at zero until RefreshMetrics runs or a
 * different Metrics object is assigned. The sync-group methods follow only the most recently
 * triggered group id. Each setter skips notification when the value is unchanged, and derived
 * properties are re-announced from the setters they depend on.
 */
using Caliburn.Micro;
using InSight.Camera.Threads;
using System;
using System.Windows.Media;

namespace InSight.UiPerformanceDashboard
{
  /// <summary>
  /// ViewModel for one camera row of the Performance Dashboard.
  /// Mirrors the camera's capture metrics and derives warning states from them.
  /// </summary>
  internal class CameraMetricsViewModel : PropertyChangedBase
  {
    /// <summary>
    /// Thresholds are inclusive lower bounds: a peak depth of 50 to 99 grades as WARNING, and 100
    /// or more as CRITICAL.
    /// </summary>
    private const long QueueDepthWarningThreshold = 50;
    private const long QueueDepthCriticalThreshold = 100;
    /// <summary>
    /// Compared against the average save time, not MaxSaveTimeMs; 500.0 up to but not including
    /// 1000.0 grades as WARNING.
    /// </summary>
    private const double SaveTimeWarningThresholdMs = 500.0;
    private const double SaveTimeCriticalThresholdMs = 1000.0;
    /// <summary>
    /// Likewise compared against the average trigger latency rather than MaxTriggerLatencyMs.
    /// </summary>
    private const double TriggerLatencyWarningThresholdMs = 500.0;
    private const double TriggerLatencyCriticalThresholdMs = 1000.0;

    private string _cameraName;
    private bool _isConnected;
    private bool _isReady;
    /// <summary>
    /// Source object read on each refresh; its values are copied into the fields below rather than
    /// exposed directly.
    /// </summary>
    private CaptureMetrics _metrics;
    /// <summary>
    /// Counts only on-time completions of the tracked group; stragglers leave it unchanged.
    /// </summary>
    private int _syncGroupsCompleted;

    private long _imagesReceived;
    private long _imagesSaved;
    private long _saveFailures;
    private long _peakQueueDepth;
    private double _averageSaveTimeMs;
    private long _maxSaveTimeMs;
    private long _manualTriggerCount;
    private long _intervalTriggerCount;
    private long _maxTriggerLatencyMs;
    private double _averageTriggerLatencyMs;

    private Brush _queueDepthWarningBrush;
    private Brush _saveTimeWarningBrush;
    private Brush _triggerLatencyWarningBrush;

    /// <summary>
    /// Guid.Empty means no group has been triggered yet, which LastSyncGroupIdShort shows as
    /// "None".
    /// </summary>
    private Guid _lastSyncGroupId = Guid.Empty;
    private string _lastSyncGroupStatus = "Idle";
    private string _queueDepthStatus = "Normal";
    private string _saveTimeStatus = "Normal";
    private string _triggerLatencyStatus = "Normal";

    /// <summary>
    /// Initializes a new instance of CameraMetricsViewModel.
    /// </summary>
    public CameraMetricsViewModel(string cameraName, CaptureMetrics metrics, bool isConnected = true)
    {
      _cameraName = cameraName;
      _metrics = metrics;
      _isConnected = isConnected;
      // All three indicators start out sharing one green brush; the first grading replaces each
      // with its own instance.
      InitializeDefaultBrushes();
    }

    /// <summary>
    /// All warning indicators start out green.
    /// </summary>
    private void InitializeDefaultBrushes()
    {
      var normalBrush = new SolidColorBrush(Colors.Green);
      _queueDepthWarningBrush = normalBrush;
      _saveTimeWarningBrush = normalBrush;
      _triggerLatencyWarningBrush = normalBrush;
    }

    public string CameraName
    {
      get => _cameraName;
      set
      {
        if (_cameraName == value)
          return;
        _cameraName = value;
        NotifyOfPropertyChange(nameof(CameraName));
      }
    }

    public bool IsConnected
    {
      get => _isConnected;
      set
      {
        if (_isConnected == value)
          return;
        _isConnected = value;
        NotifyOfPropertyChange(nameof(IsConnected));
        // ShowPlaceholder is derived from IsConnected, so it must be re-announced here or the
        // placeholder would not toggle.
        NotifyOfPropertyChange(nameof(ShowPlaceholder));
      }
    }

    public bool IsReady
    {
      get => _isReady;
      set
      {
        if (_isReady == value)
          return;
        _isReady = value;
        NotifyOfPropertyChange(nameof(IsReady));
      }
    }

    /// <summary>
    /// A placeholder is shown while the camera is not connected.
    /// </summary>
    public bool ShowPlaceholder => !IsConnected;

    public CaptureMetrics Metrics
    {
      get => _metrics;
      set
      {
        // Reference check: reassigning the same object does not refresh, while a new object
        // refreshes immediately through RefreshMetrics.
        if (ReferenceEquals(_metrics, value))
          return;
        _metrics = value;
        NotifyOfPropertyChange(nameof(Metrics));
        RefreshMetrics();
      }
    }

    /// <summary>
    /// Copies the current values from the CaptureMetrics object and updates the warning states.
    /// </summary>
    public void RefreshMetrics()
    {
      // With no source object, the previously copied values and warning states stay as they are.
      if (_metrics == null)
        return;

      ImagesReceived = _metrics.ImagesReceived;
      ImagesSaved = _metrics.ImagesSaved;
      SaveFailures = _metrics.SaveFailures;
      PeakQueueDepth = _metrics.PeakQueueDepth;
      AverageSaveTimeMs = _metrics.AverageSaveTimeMs;
      MaxSaveTimeMs = _metrics.MaxSaveTimeMs;
      ManualTriggerCount = _metrics.ManualTriggerCount;
      IntervalTriggerCount = _metrics.IntervalTriggerCount;
      MaxTriggerLatencyMs = _metrics.MaxTriggerLatencyMs;
      AverageTriggerLatencyMs = _metrics.AverageTriggerLatencyMs;

      // Must come after the copies, because grading reads PeakQueueDepth and the averages just
      // set.
      UpdateWarningStates();
    }

    public void OnSyncGroupTriggered(Guid syncGroupId)
    {
      // A new trigger replaces the tracked group, so later delivery or completion calls for the
      // previous id are dropped.
      LastSyncGroupId = syncGroupId;
      LastSyncGroupStatus = "Triggered";
    }

    public void OnSyncGroupImageDelivered(Guid syncGroupId)
    {
      // Delivery for any other group does not overwrite the status of the tracked one.
      if (LastSyncGroupId == syncGroupId)
      {
        LastSyncGroupStatus = "Delivered";
      }
    }

    public void OnSyncGroupCompleted(Guid syncGroupId, bool wasOnTime)
    {
      if (LastSyncGroupId != syncGroupId)
        return;

      if (wasOnTime)
      {
        // Only on-time completions are counted; if three tracked groups complete and one is late,
        // the counter ends at 2.
        SyncGroupsCompleted++;
        LastSyncGroupStatus = "On-time";
      }
      else
      {
        LastSyncGroupStatus = "Straggler";
      }
    }

    private void UpdateWarningStates()
    {
      UpdateQueueDepthWarning();
      UpdateSaveTimeWarning();
      UpdateTriggerLatencyWarning();
    }

    private void UpdateQueueDepthWarning()
    {
      // Checked from highest bound to lowest, so a value such as 120 that meets both bounds grades
      // CRITICAL rather than WARNING.
      if (PeakQueueDepth >= QueueDepthCriticalThreshold)
      {
        QueueDepthStatus = "CRITICAL";
        // A new brush is created on every grading, so the reference check in the brush setter
        // never matches and the brush is re-announced on each refresh.
        QueueDepthWarningBrush = new SolidColorBrush(Colors.Red);
      }
      else if (PeakQueueDepth >= QueueDepthWarningThreshold)
      {
        QueueDepthStatus = "WARNING";
        QueueDepthWarningBrush = new SolidColorBrush(Colors.Orange);
      }
      else
      {
        QueueDepthStatus = "Normal";
        QueueDepthWarningBrush = new SolidColorBrush(Colors.Green);
      }
    }

    private void UpdateSaveTimeWarning()
    {
      // Example: an average of 750.0 ms fails the first test and passes the second, giving WARNING
      // and orange.
      if (AverageSaveTimeMs >= SaveTimeCriticalThresholdMs)
      {
        SaveTimeStatus = "CRITICAL";
        SaveTimeWarningBrush = new SolidColorBrush(Colors.Red);
      }
      else if (AverageSaveTimeMs >= SaveTimeWarningThresholdMs)
      {
        SaveTimeStatus = "WARNING";
        SaveTimeWarningBrush = new SolidColorBrush(Colors.Orange);
      }
      else
      {
        SaveTimeStatus = "Normal";
        SaveTimeWarningBrush = new SolidColorBrush(Colors.Green);
      }
    }

    private void UpdateTriggerLatencyWarning()
    {
      // Graded on the average, so a single slow trigger raises MaxTriggerLatencyMs but moves this
      // grade only through its effect on the average.
      if (AverageTriggerLatencyMs >= TriggerLatencyCriticalThresholdMs)
      {
        TriggerLatencyStatus = "CRITICAL";
        TriggerLatencyWarningBrush = new SolidColorBrush(Colors.Red);
      }
      else if (AverageTriggerLatencyMs >= TriggerLatencyWarningThresholdMs)
      {
        TriggerLatencyStatus = "WARNING";
        TriggerLatencyWarningBrush = new SolidColorBrush(Colors.Orange);
      }
      else
      {
        TriggerLatencyStatus = "Normal";
        TriggerLatencyWarningBrush = new SolidColorBrush(Colors.Green);
      }
    }

    public long ImagesReceived
    {
      get => _imagesReceived;
      set
      {
        if (_imagesReceived == value)
          return;
        _imagesReceived = value;
        NotifyOfPropertyChange(nameof(ImagesReceived));
      }
    }

    public long ImagesSaved
    {
      get => _imagesSaved;
      set
      {
        if (_imagesSaved == value)
          return;
        _imagesSaved = value;
        NotifyOfPropertyChange(nameof(ImagesSaved));
      }
    }

    public long SaveFailures
    {
      get => _saveFailures;
      set
      {
        if (_saveFailures == value)
          return;
        _saveFailures = value;
        NotifyOfPropertyChange(nameof(SaveFailures));
      }
    }

    public long PeakQueueDepth
    {
      get => _peakQueueDepth;
      set
      {
        if (_peakQueueDepth == value)
          return;
        _peakQueueDepth = value;
        NotifyOfPropertyChange(nameof(PeakQueueDepth));
      }
    }

    public double AverageSaveTimeMs
    {
      get => _averageSaveTimeMs;
      set
      {
        // Changes of 0.01 ms or less are ignored: moving from 120.004 to 120.010 keeps 120.004 and
        // raises no notification.
        if (Math.Abs(_averageSaveTimeMs - value) <= 0.01)
          return;
        _averageSaveTimeMs = value;
        NotifyOfPropertyChange(nameof(AverageSaveTimeMs));
      }
    }

    public long MaxSaveTimeMs
    {
      get => _maxSaveTimeMs;
      set
      {
        if (_maxSaveTimeMs == value)
          return;
        _maxSaveTimeMs = value;
        NotifyOfPropertyChange(nameof(MaxSaveTimeMs));
      }
    }

    public string QueueDepthStatus
    {
      get => _queueDepthStatus;
      set
      {
        if (_queueDepthStatus == value)
          return;
        _queueDepthStatus = value;
        NotifyOfPropertyChange(nameof(QueueDepthStatus));
      }
    }

    public string SaveTimeStatus
    {
      get => _saveTimeStatus;
      set
      {
        if (_saveTimeStatus == value)
          return;
        _saveTimeStatus = value;
        NotifyOfPropertyChange(nameof(SaveTimeStatus));
      }
    }

    public Brush QueueDepthWarningBrush
    {
      get => _queueDepthWarningBrush;
      set
      {
        if (ReferenceEquals(_queueDepthWarningBrush, value))
          return;
        _queueDepthWarningBrush = value;
        NotifyOfPropertyChange(nameof(QueueDepthWarningBrush));
      }
    }

    public Brush SaveTimeWarningBrush
    {
      get => _saveTimeWarningBrush;
      set
      {
        if (ReferenceEquals(_saveTimeWarningBrush, value))
          return;
        _saveTimeWarningBrush = value;
        NotifyOfPropertyChange(nameof(SaveTimeWarningBrush));
      }
    }

    public long ManualTriggerCount
    {
      get => _manualTriggerCount;
      set
      {
        if (_manualTriggerCount == value)
          return;
        _manualTriggerCount = value;
        NotifyOfPropertyChange(nameof(ManualTriggerCount));
        // TotalTriggerCount is computed from both counters, so each counter setter re-announces
        // it.
        NotifyOfPropertyChange(nameof(TotalTriggerCount));
      }
    }

    public long IntervalTriggerCount
    {
      get => _intervalTriggerCount;
      set
      {
        if (_intervalTriggerCount == value)
          return;
        _intervalTriggerCount = value;
        NotifyOfPropertyChange(nameof(IntervalTriggerCount));
        NotifyOfPropertyChange(nameof(TotalTriggerCount));
      }
    }

    /// <summary>
    /// Example: 3 manual plus 7 interval triggers gives 10.
    /// </summary>
    public long TotalTriggerCount => ManualTriggerCount + IntervalTriggerCount;

    public long MaxTriggerLatencyMs
    {
      get => _maxTriggerLatencyMs;
      set
      {
        if (_maxTriggerLatencyMs == value)
          return;
        _maxTriggerLatencyMs = value;
        NotifyOfPropertyChange(nameof(MaxTriggerLatencyMs));
      }
    }

    public double AverageTriggerLatencyMs
    {
      get => _averageTriggerLatencyMs;
      set
      {
        // Same 0.01 ms tolerance as AverageSaveTimeMs; grading reads the stored value, so a change
        // within the tolerance cannot move the grade across a threshold.
        if (Math.Abs(_averageTriggerLatencyMs - value) <= 0.01)
          return;
        _averageTriggerLatencyMs = value;
        NotifyOfPropertyChange(nameof(AverageTriggerLatencyMs));
      }
    }

    public string TriggerLatencyStatus
    {
      get => _triggerLatencyStatus;
      set
      {
        if (_triggerLatencyStatus == value)
          return;
        _triggerLatencyStatus = value;
        NotifyOfPropertyChange(nameof(TriggerLatencyStatus));
      }
    }

    public Brush TriggerLatencyWarningBrush
    {
      get => _triggerLatencyWarningBrush;
      set
      {
        if (ReferenceEquals(_triggerLatencyWarningBrush, value))
          return;
        _triggerLatencyWarningBrush = value;
        NotifyOfPropertyChange(nameof(TriggerLatencyWarningBrush));
      }
    }

    public Guid LastSyncGroupId
    {
      get => _lastSyncGroupId;
      set
      {
        if (_lastSyncGroupId == value)
          return;
        _lastSyncGroupId = value;
        NotifyOfPropertyChange(nameof(LastSyncGroupId));
        // LastSyncGroupIdShort is derived from the id, so it is re-announced with it.
        NotifyOfPropertyChange(nameof(LastSyncGroupIdShort));
      }
    }

    /// <summary>
    /// First eight characters of the last sync group id, or "None".
    /// </summary>
    public string LastSyncGroupIdShort =>
      LastSyncGroupId == Guid.Empty ? "None" : LastSyncGroupId.ToString().Substring(0, 8);

    public int SyncGroupsCompleted
    {
      get => _syncGroupsCompleted;
      set
      {
        if (_syncGroupsCompleted == value)
          return;
        _syncGroupsCompleted = value;
        NotifyOfPropertyChange(nameof(SyncGroupsCompleted));
      }
    }

    public string LastSyncGroupStatus
    {
      get => _lastSyncGroupStatus;
      set
      {
        if (_lastSyncGroupStatus == value)
          return;
        _lastSyncGroupStatus = value;
        NotifyOfPropertyChange(nameof(LastSyncGroupStatus));
      }
    }
  }
}
