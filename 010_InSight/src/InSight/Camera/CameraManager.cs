/*
 * Tracks the cameras reported by the camera SDK in a concurrent dictionary keyed by "IP:<address>"
 * or "USB:<serial>". It keeps each camera's hardware trigger state and the image-folder conflict
 * check in step with that list. SDK notifications arrive on a dedicated notification thread and
 * cause a full rescan. A rescan updates or creates proxies, marks vanished USB cameras
 * unavailable, rechecks image folders and then raises CameraListChangedEvent. Changes to the
 * hardware-sync flag or the lead camera reach HandleDataEvent through a dispatcher and recompute
 * trigger states, which a counted suspend/resume pair can switch off in between.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using InSight.CaptureManagement;
using InSight.Camera.Alarms;
using InSight.Camera.Services;
using InSight.Camera.Threads;
using InSight.EventGroups;
using P1.CameraSdk;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataEventStorage;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;

namespace InSight.Camera {
  public sealed class CameraManager : IDataEventHandler {
    /// <summary>
    /// Handlers receive the live dictionary instance, not a snapshot. The event is raised after
    /// scans and after cameras are added, or an IP camera is removed, on whichever thread did that
    /// work.
    /// </summary>
    public event Action<ConcurrentDictionary<string, CameraProxy>> CameraListChangedEvent;

    /// <summary>
    /// Client ids passed to Subscribe so HandleDataEvent can tell which event-group entry changed.
    /// </summary>
    private enum EventId {
      kEnableHwSynchronizationChanged,
      kLeadCameraChanged,
    }

    /// <summary>
    /// Scans never remove entries. They only mark USB cameras unavailable; RemoveIpCamera is the
    /// only removal path.
    /// </summary>
    private readonly ConcurrentDictionary<string, CameraProxy> _cameraList = new();
    private readonly SdkNotificationThread _notificationThread;
    private readonly CameraEventGroup _cameraEventGroup;
    private readonly DataEventStorage _cameraSettingsStorage;
    private readonly string _cameraSettingsStorageGroup;
    private CameraHwTriggerService _cameraHwTriggerService;
    private FocusControlService _focusControlService;
    /// <summary>
    /// Nesting depth of SuspendHwSynchronization calls. Only the 0→1 and 1→0 transitions change
    /// _isHwSynchronizationSuspended.
    /// </summary>
    private int _hwSynchronizationSuspendCount;
    /// <summary>
    /// Volatile so that a value set by Suspend/Resume on one thread is seen by
    /// UpdateHwSynchronization running on another.
    /// </summary>
    private volatile bool _isHwSynchronizationSuspended;
    private readonly CameraSetupService _cameraSetupService;
    /// <summary>
    /// Set once by Terminate and never cleared; after that, notifications and scans return
    /// immediately.
    /// </summary>
    private bool _isTerminating;

    public CameraManager(AlarmManager alarmManager, CameraHwTriggerService cameraHwTriggerService,
                         FocusControlService focusControlService, CameraEventGroup cameraEventGroup,
                         DataEventStorage cameraSettingsStorage, string cameraSettingsStorageGroup,
                         bool deferScan = false) {
      _cameraEventGroup = cameraEventGroup;
      _cameraSettingsStorage = cameraSettingsStorage;
      _cameraSettingsStorageGroup = cameraSettingsStorageGroup;
      _cameraHwTriggerService = cameraHwTriggerService;
      _focusControlService = focusControlService;
      // This single setup service is handed to every CameraProxy this manager creates.
      _cameraSetupService = CameraServicesFactory.CreateSetupService(CameraServicesFactory.CreateTimeSyncService(),
                                                                     _cameraHwTriggerService, _focusControlService,
                                                                     _cameraEventGroup);
      _notificationThread = new SdkNotificationThread("CameraSdkNotificationThread");
      // RunNotify runs on the notification thread, so scans caused by SDK events run there rather
      // than on the constructing thread.
      _notificationThread.Subscribe(RunNotify);
      _notificationThread.UserMessageDelegate = ShowUserMessage;
      _notificationThread.Start();

      // Terminate only raises the flag; the notification thread is not stopped here.
      Termination.OnBeginTerminate += Terminate;

      // CaptureManager and AlarmManager must be assigned before the initial scan below, because
      // ScanForCameras passes both into each new proxy.
      CaptureManager = new CaptureManager(this);
      AlarmManager = alarmManager;
      // Subscribe to DataEvents
      var dispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher,
                                               System.Windows.Threading.DispatcherPriority.Normal);
      cameraEventGroup.EnableHwSynchronization.Subscribe(dispatcher, (int)EventId.kEnableHwSynchronizationChanged);
      cameraEventGroup.LeadCamera.Subscribe(dispatcher, (int)EventId.kLeadCameraChanged);

      if (!deferScan) {
        ScanForCameras();
      }
    }

    /// <summary>
    /// Both known ids lead to the same full recomputation; the event payload is not read and
    /// unknown ids are ignored.
    /// </summary>
    public void HandleDataEvent(int clientId, DataEventBase dataEvent) {
      switch (clientId) {
        case (int)EventId.kEnableHwSynchronizationChanged:
          UpdateHwSynchronization();
          break;
        case (int)EventId.kLeadCameraChanged:
          UpdateHwSynchronization();
          break;
      }
    }

    /// <summary>
    /// Only the lead camera gets its trigger turned on, and only while sync is enabled and not
    /// suspended. For example, with sync enabled and lead "USB:123", that proxy gets kTriggerOn and
    /// every other supporting proxy gets kTriggerOff. During a suspension all of them get
    /// kTriggerOff. Proxies without hardware trigger support are skipped entirely.
    /// </summary>
    private void UpdateHwSynchronization() {
      var isEnabled = IsHwSynchronizationEnabled && !_isHwSynchronizationSuspended;
      foreach (var cameraProxy in CameraList.Values) {
        if (!cameraProxy.IsHwTriggeringSupported) {
          continue;
        }

        var isLeadCamera = IsLeadCamera(cameraProxy);
        var triggerValue = (isEnabled && isLeadCamera)
                               ? CameraHwTriggerService.TriggerValue.kTriggerOn
                               : CameraHwTriggerService.TriggerValue.kTriggerOff;
        _cameraHwTriggerService.SetHwTrigger(cameraProxy, triggerValue);
        cameraProxy.UpdateHwForwardTriggering();
      }
    }

    /// <summary>
    /// Temporarily suspends HW synchronization (fw trigger forwarding).
    /// Call ResumeHwSynchronization to restore forwarding.
    /// </summary>
    public void SuspendHwSynchronization() {
      // Example: two Suspend calls raise the count to 2, but only the first one applies the
      // change; the other returns here.
      if (Interlocked.Increment(ref _hwSynchronizationSuspendCount) != 1) {
        return;
      }

      _isHwSynchronizationSuspended = true;
      UpdateHwSynchronization();
      Logger.LogDebug("CameraManager: Hardware trigger forwarding suspended");
    }

    /// <summary>
    /// Resumes HW synchronization after it was suspended.
    /// </summary>
    public void ResumeHwSynchronization() {
      // Keeps the count from going below zero when Resume is called without a matching Suspend.
      if (_hwSynchronizationSuspendCount == 0) {
        return;
      }

      // Only the call that brings the count back to 0 clears the flag. With a count of 2, the
      // first Resume leaves forwarding suspended.
      if (Interlocked.Decrement(ref _hwSynchronizationSuspendCount) != 0) {
        return;
      }

      _isHwSynchronizationSuspended = false;
      UpdateHwSynchronization();
      Logger.LogDebug("CameraManager: Hardware trigger forwarding resumed");
    }

    /// <summary>
    /// Runs the scan on the thread pool so the caller does not block; the lock inside
    /// ScanForCameras serialises it against other scans.
    /// </summary>
    public void StartScanning() => Task.Run(() => ScanForCameras());

    private void Terminate() => _isTerminating = true;

    private void ShowUserMessage(string title, string message, params object[] args) {
      // The message is a composite format string, so braces in it must match the supplied args or
      // string.Format throws.
      var msg = string.Format(message, args);
      Logger.LogInformation(msg);
      MessageBox.Show(msg, title, MessageBoxButton.OK, MessageBoxImage.Warning);
    }

    /// <summary>
    /// Every SDK event, including types not listed here, ends in a full rescan; the branches differ
    /// only in what they log. Non-SDK events are only logged.
    /// </summary>
    private void Notify(INotificationEvent notificationEvent) {
      if (_isTerminating) {
        return;
      }
      if (notificationEvent.IsSdkEvent) {
        if (notificationEvent.Type == SdkEventType.CameraFound) {
          if (notificationEvent.Camera != null) {
            Logger.LogInformation("CameraManager - Found " + notificationEvent.Camera);
          }
          else {
            Logger.LogInformation("CameraManager - Found camera");
          }
        }
        else if (notificationEvent.Type == SdkEventType.CameraRemoved) {
          Logger.LogInformation("CameraManager - handled notification " + notificationEvent);
        }
        else if (notificationEvent.Type == SdkEventType.CameraOpened) {
          Logger.LogInformation("CameraManager - Camera Opened");
        }
        else if (notificationEvent.Type == SdkEventType.CameraClosed) {
          Logger.LogInformation("CameraManager - Camera Closed");
        }
        ScanForCameras();
      }
      else {
        Logger.LogInformation("CameraManager - unhandled notification");
      }
    }

    private void RunNotify(INotificationEvent notificationEvent) {
      Notify(notificationEvent);
    }

    private void ScanForCameras() {
      if (_isTerminating) {
        return;
      }
      // Serialises scans started by the constructor, StartScanning and the notification thread so
      // two passes never interleave.
      lock (CameraList) {
        // Copied into a list because the descriptors are enumerated again in the second pass, once
        // for every USB proxy.
        var cList = new List<CameraDescriptor>(P1.CameraSdk.Camera.AvailableCameras());
        foreach (var iSinght in cList) {
          var id = CalculateCameraId(iSinght);
          var connection = "";
          var isUsb = false;
          // Enum values not listed leave the label empty and isUsb false; isUsb is used only in
          // the log line below.
          switch (iSinght.Connection) {
            case TetherConnection.kUnknown:
              connection = "?";
              break;
            case TetherConnection.kTcpIp:
              connection = "TCP/IP";
              break;
            case TetherConnection.kUsb10:
              connection = "USB";
              isUsb = true;
              break;
            case TetherConnection.kUsb20:
              connection = "USB 2";
              isUsb = true;
              break;
            case TetherConnection.kUsb30:
              connection = "USB 3";
              isUsb = true;
              break;
          }
          // A known camera keeps its name; only availability, open state and connection label are
          // refreshed.
          if (_cameraList.ContainsKey(id)) {
            var cameraProxy = _cameraList[id];
            cameraProxy.Available = true;
            cameraProxy.Connected = iSinght.IsOpen;
            cameraProxy.Connection = connection;
            _cameraList[id] = cameraProxy;
          }
          else {
            CameraProxy cameraProxy;
            if (CameraList.ContainsKey(id)) {
              cameraProxy = CameraList[id];
              cameraProxy.Connected = iSinght.IsOpen;
              cameraProxy.Available = true;
              cameraProxy.Name = iSinght?.Name ?? "?";
              cameraProxy.Connection = connection;
            }
            else {
              cameraProxy = new CameraProxy(AlarmManager, CaptureManager, _cameraSetupService, _focusControlService,
                                            _cameraSettingsStorage, _cameraSettingsStorageGroup,
                                            serialNo: iSinght?.SerialNum ?? "", ipAddress: iSinght?.IPv4 ?? "",
                                            name: iSinght?.Name ?? "?") {
                IsExpected = false,
                Connected = iSinght.IsOpen,
                Available = true,
                Connection = connection
              };
              cameraProxy.ChangedEvent += OnCameraProxyChanged;
            }
            // Recomputed from the event group's expected-camera list each time a camera is added
            // in this pass.
            cameraProxy.IsExpected = _cameraEventGroup.ExpectedCameraList.Data.Contains(cameraProxy.Id);
            _ = _cameraList.TryAdd(id, cameraProxy);
            Logger.LogInformation($"Add {iSinght} IsUSB: {isUsb} ({cameraProxy.IsUsb})");
          }
        }

        // Mark USB cameras that are no longer announced as unavailable
        foreach (var id in new List<string>(_cameraList.Keys)) {
          var val = _cameraList[id];
          if (!val.IsUsb) {
            continue;
          }
          var isAvailable = false;
          foreach (var x in cList) {
            // Matching relies on the proxy's GetId producing the same "IP:"/"USB:" format as
            // CalculateCameraId.
            if (val.GetId() == CalculateCameraId(x)) {
              isAvailable = true;
              break;
            }
          }
          if (val.Available != isAvailable) {
            val.Available = isAvailable;
            val.Connected = false;
            _cameraList[id] = val;
          }
        }
        // Runs before the event so handlers already see the updated IsCaptureBlocked and
        // per-camera blocking.
        CheckImageFolders();
        // Checked again because termination may have begun while the scan was running.
        if (!_isTerminating) {
          CameraListChangedEvent?.Invoke(_cameraList);
        }
      }
    }

    public bool Connect(CameraProxy cameraProxy) => false;

    /// <summary>
    /// Creates a proxy for a manually entered address that is marked available but not connected,
    /// with the address shown as its connection label. The proxy is stored under its own Id.
    /// </summary>
    public CameraProxy AddIpCamera(string name, string ipAddress) {
      var cameraProxy = new CameraProxy(AlarmManager, CaptureManager, _cameraSetupService, _focusControlService,
                                        _cameraSettingsStorage, _cameraSettingsStorageGroup, serialNo: "",
                                        ipAddress: ipAddress, name: name) {
        IsExpected = false,
        Connected = false,
        Available = true,
        Name = name,
        Connection = ipAddress
      };
      cameraProxy.ChangedEvent += OnCameraProxyChanged;
      cameraProxy.IsExpected = _cameraEventGroup.ExpectedCameraList.Data.Contains(cameraProxy.Id);
      _ = _cameraList.TryAdd(cameraProxy.Id, cameraProxy);
      CameraListChangedEvent?.Invoke(_cameraList);
      CheckImageFolders();
      return cameraProxy;
    }

    /// <summary>
    /// The key/value overload of TryRemove removes the entry only if "IP:&lt;address&gt;" currently
    /// maps to this same proxy. The event is raised whether or not anything was removed.
    /// </summary>
    public void RemoveIpCamera(CameraProxy cameraProxy) {
      var id = $"IP:{cameraProxy.IpAddress}";
      _ = _cameraList.TryRemove(new KeyValuePair<string, CameraProxy>(id, cameraProxy));
      CameraListChangedEvent?.Invoke(_cameraList);
    }

    public CameraProxy AddUsbCamera(string id) {
      var opts = id.Split(":");
      if (opts.Length != 2) {
        return null;
      }
      if (opts[0] != "USB") {
        return null;
      }
      var serialNumber = opts[1];
      CameraProxy cameraProxy;
      if (CameraList.ContainsKey(id)) {
        cameraProxy = CameraList[id];
        cameraProxy.IsExpected = _cameraEventGroup.ExpectedCameraList.Data.Contains(cameraProxy.Id);
      }
      else {
        cameraProxy = new CameraProxy(AlarmManager, CaptureManager, _cameraSetupService, _focusControlService,
                                      _cameraSettingsStorage, _cameraSettingsStorageGroup,
                                      serialNo: serialNumber, ipAddress: string.Empty, name: null) {
          Connected = false,
          Available = false,
          Connection = string.Empty
        };
        cameraProxy.ChangedEvent += OnCameraProxyChanged;
        cameraProxy.IsExpected = _cameraEventGroup.ExpectedCameraList.Data.Contains(cameraProxy.Id);
        _ = _cameraList.TryAdd(cameraProxy.Id, cameraProxy);
        CameraListChangedEvent?.Invoke(_cameraList);
      }
      CheckImageFolders();
      return cameraProxy;
    }

    /// <summary>
    /// Any proxy change can alter its folder or connection state, so the folder conflict check is
    /// rerun.
    /// </summary>
    private void OnCameraProxyChanged() {
      CheckImageFolders();
    }

    /// <summary>
    /// Only connected cameras are compared, case-insensitively; a single clash blocks capture on
    /// every camera, connected or not. Example: two connected cameras using "D:\Img" and "d:\img"
    /// set IsCaptureBlocked on all proxies. Disconnected cameras sharing a folder do not count.
    /// </summary>
    private void CheckImageFolders() {
      var hasDuplicates                                                                                = false;
      var folderSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
      foreach (var camera in CameraList.Values.Where(camera => camera.Connected)) {
        if (folderSet.Add(camera.ImageDirectory)) {
          continue;
        }
        hasDuplicates = true;
        break;
      }
      foreach (var camera in CameraList.Values) {
        camera.IsCapturingBlocked = hasDuplicates;
      }
      IsCaptureBlocked = hasDuplicates;
    }

    /// <summary>
    /// Backs up the cameras log files to the specified folder
    /// </summary>
    /// <param name="folder">The folder where the log files are saved</param>
    /// <param name="clearFolder">If true the folder will be cleared before new files are downloaded</param>
    /// <returns>
    /// Returns the downloaded number of files. I.e. it returns 0 if there are no connected cameras and
    /// they are no errors.
    /// </returns>
    public async Task<int> GetCameraLogsAsync(string folder, bool clearFolder) {
      // A missing folder returns 0 without creating the folder.
      if (!Directory.Exists(folder)) {
        return 0;
      }
      if (clearFolder) {
        // A failure while clearing is logged and the download still proceeds.
        try {
          var oldLogFiles = Directory.GetFiles(folder);
          foreach (var oldLogFile in oldLogFiles) {
            File.Delete(oldLogFile);
          }
        }
        catch (Exception e) {
          Logger.LogWarning("Unable to clear folder " + folder + ": " + e.Message);
        }
      }

      // Snapshot taken so the background loop is not affected by later list changes; cameras are
      // downloaded one after another on a single pool thread.
      var cameras = CameraList.Values.ToList();
      var noOfLogs = 0;
      await Task.Run(() => {
        foreach (var cameraProxy in cameras) {
          try {
            if (cameraProxy.Connected) {
              var name = cameraProxy.SerialNo;
              var targetFilePath = Path.Combine(folder, name + ".log");
              // If "1234.log" already exists, the target becomes "1234_1.log", then "1234_2.log",
              // and so on until a free name is found.
              var k = 1;
              while (File.Exists(targetFilePath)) {
                targetFilePath = Path.Combine(folder, name + $"_{k}.log");
                k++;
              }
              cameraProxy.Camera.DownloadFile(DownloadFileId.kCurrentLogFile, targetFilePath);
              // Counted only after DownloadFile returns without throwing; a failing camera is
              // logged and skipped.
              noOfLogs++;
            }
          }
          catch (Exception e) {
            Logger.LogWarning("Unable to download log from " + cameraProxy.SerialNo + ". Exception: " + e.Message);
          }
        }
      });

      return noOfLogs;
    }

    public System.Collections.Concurrent.ConcurrentDictionary<string, CameraProxy> CameraList => _cameraList;
    public bool IsHwSynchronizationEnabled => _cameraEventGroup.EnableHwSynchronization.Data;
    public string LeadCameraId => _cameraEventGroup.LeadCamera.Data;

    public bool IsLeadCamera(CameraProxy cameraProxy) {
      // A null proxy or an unset lead id means no camera is the lead.
      if (cameraProxy == null || string.IsNullOrEmpty(LeadCameraId)) {
        return false;
      }
      return cameraProxy.GetId() == LeadCameraId;
    }

    /// <summary>
    /// Rejects a folder already used by another connected camera, comparing lower-cased paths and
    /// skipping the proxy itself by reference. Otherwise the folder is accepted only if it exists
    /// on disk.
    /// </summary>
    public bool ValidateImageFolder(CameraProxy cameraProxy, string imageFolder) {
      foreach (var other in CameraList.Values.Where(camera => camera.Connected)) {
        if (cameraProxy != other && other.ImageDirectory.ToLower() == imageFolder.ToLower()) {
          return false;
        }
      }
      return Directory.Exists(imageFolder);
    }

    public bool IsCaptureBlocked { get; private set; }

    /// <summary>
    /// TCP/IP cameras are keyed by address; every other connection type, including unknown, is
    /// keyed as USB by serial number.
    /// </summary>
    private string CalculateCameraId(CameraDescriptor cameraDescriptor) {
      if (cameraDescriptor.Connection == TetherConnection.kTcpIp) {
        return $"IP:{cameraDescriptor.IPv4}";
      }
      return $"USB:{cameraDescriptor.SerialNum}";
    }

    public CaptureManager CaptureManager { get; }
    public AlarmManager AlarmManager { get; }
  }
}
