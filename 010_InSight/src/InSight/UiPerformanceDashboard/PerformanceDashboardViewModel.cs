using Caliburn.Micro;
using InSight.CaptureManagement;
using InSight.Camera;
using InSight.Camera.Threads;
using P1Infrastructure.Logging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace InSight.UiPerformanceDashboard
{
  /// <summary>
  /// ViewModel for the Performance Dashboard.
  /// Displays real-time capture performance metrics for all connected cameras, sync groups, and queue status.
  /// </summary>
  internal class PerformanceDashboardViewModel : PropertyChangedBase
  {
    /// <summary>
    /// Polls every camera row on the UI thread; rows are not refreshed by metrics events.
    /// </summary>
    private System.Windows.Threading.DispatcherTimer _updateTimer;
    /// <summary>
    /// Grows with each subscribed camera name and is not read anywhere in this class.
    /// </summary>
    private List<string> _allCameraNames = new List<string>();

    /// <summary>
    /// Maximum number of sync groups to keep in memory for the table display.
    /// </summary>
    private const int MaxSyncGroupHistoryCount = 10;

    /// <summary>
    /// Initializes a new instance of PerformanceDashboardViewModel.
    /// </summary>
    public PerformanceDashboardViewModel()
    {
      _cameraMetrics = new ObservableCollection<CameraMetricsViewModel>();
      _syncGroups = new ObservableCollection<SyncGroupMetricsViewModel>();
    }

    // ===================== Multi-Camera Support =====================

    private ObservableCollection<CameraMetricsViewModel> _cameraMetrics;
    private ObservableCollection<SyncGroupMetricsViewModel> _syncGroups;
    private CaptureManager? _captureManager;

    /// <summary>
    /// Gets the collection of CameraMetricsViewModel for each connected camera.
    /// </summary>
    public ObservableCollection<CameraMetricsViewModel> CameraMetrics => _cameraMetrics;

    /// <summary>
    /// Gets the collection of SyncGroupMetricsViewModel for recent sync group captures.
    /// </summary>
    public ObservableCollection<SyncGroupMetricsViewModel> SyncGroups => _syncGroups;

    /// <summary>
    /// Initializes the PerformanceDashboardViewModel with the CaptureManager for sync group event subscription.
    /// </summary>
    public void InitializeCaptureManager(CaptureManager captureManager)
    {
      _captureManager = captureManager;

      // A null manager is accepted and leaves the sync-group table empty.
      if (_captureManager != null)
      {
        _captureManager.SyncCaptureSummary += OnSyncCaptureSummary;
        _captureManager.CaptureTriggered += OnCaptureTriggered;
        Logger.LogInformation("PerformanceDashboardViewModel: Subscribed to CaptureManager events");
      }
    }

/// <summary>
    /// Called when multiple camera metrics are provided to the dashboard.
    /// </summary>
    public void SetCameras(System.Collections.ObjectModel.ObservableCollection<CameraMetricsViewModel> cameras)
    {
      // Replaces the collection instead of adding to it; rows from earlier calls are dropped.
      _cameraMetrics = cameras;
      NotifyOfPropertyChange(nameof(CameraMetrics));

      // Start update timer if not already running
      InitializeUpdateTimer();

      Logger.LogInformation("PerformanceDashboardViewModel: Multiple cameras initialized");
    }

    /// <summary>
    /// Called when new capture metrics are provided by each camera.
    /// </summary>
    public void SetCaptureMetrics(CaptureMetrics camera1Metrics, CaptureMetrics camera2Metrics = null)
    {
      var cameras = new ObservableCollection<CameraMetricsViewModel>();

      // A null argument gives no row, so the same camera can be "Camera 1" or "Camera 2" depending
      // on which arguments are non-null.
      if (camera1Metrics != null)
      {
        cameras.Add(new CameraMetricsViewModel("Camera 1", camera1Metrics, isConnected: true));
      }

      if (camera2Metrics != null)
      {
        cameras.Add(new CameraMetricsViewModel("Camera 2", camera2Metrics, isConnected: true));
      }

      SetCameras(cameras);
    }

    /// <summary>
    /// Called when new capture metrics are provided (backward compatible single camera).
    /// </summary>
    public void SetCaptureMetrics(CaptureMetrics metrics)
    {
      // Backward compatibility - treat as single camera dashboard
      SetCaptureMetrics(metrics, camera2Metrics: null);
    }

    /// <summary>
    /// Initializes the DispatcherTimer for periodic UI updates (every 500ms).
    /// </summary>
    private void InitializeUpdateTimer()
    {
      // The old timer is stopped before a new one is made, so repeated calls do not leave two
      // timers refreshing.
      _updateTimer?.Stop();
      // Background priority lets input and rendering run before each refresh.
      _updateTimer = new System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Background)
      {
        Interval = TimeSpan.FromMilliseconds(500)
      };

      _updateTimer.Tick += (s, e) =>
      {
        // Refresh all camera metrics
        RefreshAllMetrics();
      };

      _updateTimer.Start();
    }

    /// <summary>
    /// Updates all camera metrics from their CaptureMetrics objects.
    /// </summary>
    private void RefreshAllMetrics()
    {
      // Reads the field on each tick, so a collection passed to SetCameras is picked up without
      // restarting the timer.
      foreach (var camera in _cameraMetrics)
      {
        camera.RefreshMetrics();
      }
    }

    /// <summary>
    /// Adds a camera to the performance dashboard or reconnects it with fresh metrics.
    /// </summary>
    /// <param name="cameraName">Camera identifier (SerialNumber or FactoryId)</param>
    /// <param name="metrics">Capture metrics from the new camera proxy</param>
    /// <param name="isConnected">Latest connection status</param>
    public void AddCamera(string cameraName, CaptureMetrics metrics, bool isConnected)
    {
      // Check if camera already exists in dashboard (reconnection scenario)
      var existing = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
      if (existing != null)
      {
        // Reconnection: update existing row with fresh metrics from new proxy
        existing.Metrics = metrics; // Use property setter to trigger UI updates
        existing.IsConnected = isConnected;
        Logger.LogDebug($"PerformanceDashboard: Camera '{cameraName}' reappeared (reconnected with fresh metrics)");
        return;
      }

      // First connection: create new row
      var newCamera = new CameraMetricsViewModel(cameraName, metrics, isConnected);
      _cameraMetrics.Add(newCamera);

      // Restart timer if this is the first camera
      if (_cameraMetrics.Count == 1)
      {
        InitializeUpdateTimer();
      }

      Logger.LogDebug($"PerformanceDashboard: Added camera '{cameraName}' (connected: {isConnected})");
    }

    /// <summary>
    /// Marks a camera as disconnected in the dashboard.
    /// </summary>
    public void RemoveCamera(string cameraName)
    {
      // Mark camera as disconnected instead of removing (allows reconnection later)
      var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
      if (camera != null)
      {
        camera.IsConnected = false;
        Logger.LogDebug($"PerformanceDashboard: Marked camera '{cameraName}' as disconnected");
      }
    }

    /// <summary>
    /// Updates the connection status of a specific camera (connected/disconnected).
    /// </summary>
    public void UpdateCameraConnectionStatus(string cameraName, bool isConnected)
    {
      var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
      if (camera != null)
      {
        camera.IsConnected = isConnected;
        Logger.LogDebug($"PerformanceDashboard: Camera '{cameraName}' connection status changed to {isConnected}");
      }
    }

    /// <summary>
    /// Updates camera metrics for a specific camera.
    /// </summary>
    public void UpdateCameraMetrics(string cameraName, CaptureMetrics metrics)
    {
      var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
      if (camera != null)
      {
        camera.Metrics = metrics;
      }
    }

    /// <summary>
    /// Called when the dashboard view is deactivated to clean up resources.
    /// </summary>
    public void OnDeactivate()
    {
      // Cleared so that the next AddCamera of a first row or SetCameras starts a new timer.
      _updateTimer?.Stop();
      _updateTimer = null;

      // Unsubscribe from CaptureManager events
      if (_captureManager != null)
      {
        _captureManager.SyncCaptureSummary -= OnSyncCaptureSummary;
        _captureManager.CaptureTriggered -= OnCaptureTriggered;
      }
    }

    /// <summary>
    /// Handles SyncCaptureSummary events (manual triggers - completion).
    /// </summary>
    private void OnSyncCaptureSummary(SyncCaptureSummaryEventArgs args)
    {
      // Marshal to UI thread for collection updates
      Execute.OnUIThread(() =>
      {
        // Create ViewModel for completed sync group
        var vm = new SyncGroupMetricsViewModel();
        // The start time is the trigger time of this group's triggered row; without one it is the
        // completion time, so it never comes after the completion.
        var triggered = _syncGroups.FirstOrDefault(g => g.SyncGroupId == args.SyncGroupId);
        vm.Initialize(args.SyncGroupId, "Manual", triggered?.TriggerTime ?? args.CompletionTime, args.CameraCount);
        vm.MarkComplete(args.CompletionTime);

        // Add to collection (newest at top)
        _syncGroups.Insert(0, vm);

        // Trim history if needed
        if (_syncGroups.Count > MaxSyncGroupHistoryCount)
        {
          // The list grows by one per event, so one removal keeps it at the limit.
          _syncGroups.RemoveAt(_syncGroups.Count - 1);
        }

        // Completion time minus now is usually negative, because the completion comes before the
        // handler runs.
        Logger.LogDebug($"PerformanceDashboard: Sync group {args.SyncGroupId} completed with {args.CameraCount} cameras in {(args.CompletionTime - DateTime.UtcNow).TotalMilliseconds:F0}ms");
      });
    }

    /// <summary>
    /// Handles CaptureTriggered events (interval triggers start or track dispatch).
    /// </summary>
    private void OnCaptureTriggered(CaptureTriggeredEventArgs args)
    {
      // Marshal to UI thread for collection updates
      Execute.OnUIThread(() =>
      {
        // Create ViewModel for new sync group (track dispatch or interval trigger)
        var vm = new SyncGroupMetricsViewModel();
        // Unlike the summary handler, this uses the trigger time from the event.
        vm.Initialize(args.SyncGroupId, args.TriggerSource, args.TriggerTime, args.TriggeredCount);

        // Add to collection (newest at top)
        _syncGroups.Insert(0, vm);

        // Trim history if needed
        if (_syncGroups.Count > MaxSyncGroupHistoryCount)
        {
          _syncGroups.RemoveAt(_syncGroups.Count - 1);
        }

        Logger.LogDebug($"PerformanceDashboard: Sync group {args.SyncGroupId} triggered by {args.TriggerSource} for {args.TriggeredCount} cameras");
      });
    }

    /// <summary>
    /// Subscribes to CameraProxy's connection state change events for a specific camera.
    /// </summary>
    public void SubscribeToCameraProxy(CameraProxy cameraProxy, string cameraName)
    {
      if (cameraProxy != null)
      {
        // Track this camera for future updates
        if (!_allCameraNames.Contains(cameraName))
        {
          _allCameraNames.Add(cameraName);
        }

        // The handlers are lambdas that are never unsubscribed, so a proxy keeps this view model
        // alive and subscribing twice doubles every event.
        cameraProxy.ConnectedEvent += () => OnCameraConnected(cameraName);
        cameraProxy.DisconnectedEvent += () => OnCameraDisconnected(cameraName);
        cameraProxy.ChangedEvent += () => OnCameraStatusChanged(cameraName);

        Logger.LogDebug($"PerformanceDashboard: Subscribed to camera '{cameraName}' proxy events");
      }
    }

    /// <summary>
    /// Called when a camera connects - update its status indicator.
    /// </summary>
    private void OnCameraConnected(string cameraName)
    {
      // Marshal to UI thread for thread-safe property updates
      Execute.OnUIThread(() =>
      {
        var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
        if (camera != null)
        {
          camera.IsConnected = true;
          Logger.LogDebug($"PerformanceDashboard: Camera '{cameraName}' connected");
        }
      });
    }

    /// <summary>
    /// Called when a camera disconnects - update its status indicator.
    /// </summary>
    private void OnCameraDisconnected(string cameraName)
    {
      // Marshal to UI thread for thread-safe property updates
      Execute.OnUIThread(() =>
      {
        var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
        if (camera != null)
        {
          camera.IsConnected = false;
          Logger.LogDebug($"PerformanceDashboard: Camera '{cameraName}' disconnected");
        }
      });
    }

    /// <summary>
    /// Called when camera status changes - logs the change for a known camera.
    /// </summary>
    private void OnCameraStatusChanged(string cameraName)
    {
      // Marshal to UI thread
      Execute.OnUIThread(() =>
      {
        // Only logs; connection state is changed only by the connect and disconnect events.
        var camera = _cameraMetrics.FirstOrDefault(c => c.CameraName == cameraName);
        if (camera != null)
        {
          Logger.LogDebug($"PerformanceDashboard: Camera '{cameraName}' status changed");
        }
      });
    }
  }
}
