/*
 * Adds an ImageNoGPS alarm to a camera when a captured image has a GPS week-seconds value below
 * 0.1. Setting EnableNoGpsCheck calls Update, which either subscribes to the CameraManager's
 * list-changed event and to every camera preview queue's PreviewReady event, or removes both.
 * OnCameraListChanged keeps _subscribedCameraIds in step with the camera list under
 * _subscriptionLock. Each preview event goes through OnPreviewReady, which filters it and runs the
 * checks. The alarm is added with doNotAddIfAlreadyInList, so a camera whose list already has it
 * does not get it again.
 */
namespace InSight.Camera.Services;

using P1Infrastructure.Logging;
using InSight.Camera.Alarms;
using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>
/// Service that performs image quality checks (e.g., missing GPS data).
/// Subscribes to PreviewReady events from camera image queues and checks each captured image.
/// </summary>
internal class ImageFileCheckService
{
    /// <summary>
    /// For example, 0.05 raises the alarm and 0.1 does not.
    /// </summary>
    private const double GpsWeekSecondsThreshold = 0.1;

    private readonly CameraManager _cameraManager;

    private bool _isAttached;
    private bool _enableNoGpsCheck;

    /// <summary>
    /// Gets or sets whether the no-GPS check is enabled.
    /// When set to true, automatically attaches to CameraManager events and subscribes
    /// to image queues of all connected cameras.
    /// </summary>
    public bool EnableNoGpsCheck
    {
        get => _enableNoGpsCheck;
        set
        {
            _enableNoGpsCheck = value;
            // Update runs on every set, but it only does something when the value differs from the
            // current attached state.
            Update();
        }
    }

    public ImageFileCheckService(CameraManager cameraManager)
    {
        _cameraManager = cameraManager;
    }

    private void RunChecks(PreviewReadyEventArgs args)
    {
        CheckGpsData(args);
    }

    private void CheckGpsData(PreviewReadyEventArgs args)
    {
        // Checked again here so that an event delivered after the flag was cleared adds no alarm.
        if (!_enableNoGpsCheck) return;

        if (args.GpsWeekSeconds >= GpsWeekSecondsThreshold)
        {
            return;
        }

        // GPS week seconds is zero or close to it - no GPS data in image
        AddAlarm(args, AlarmId.ImageNoGPS, "No GPS data in image");
    }

    private void AddAlarm(PreviewReadyEventArgs args, AlarmId alarmId, string message)
    {
        if (_cameraManager == null) return;

        // The alarm goes to the camera found by the event's CameraId; if that camera is no longer
        // in the list, nothing is recorded.
        if (_cameraManager.CameraList.TryGetValue(args.CameraId, out CameraProxy? camera))
        {
            camera.AlarmList.AddAlarm(alarmId, doNotAddIfAlreadyInList: true, message);
        }
    }

    private readonly HashSet<string> _subscribedCameraIds = new();
    private readonly object _subscriptionLock = new();

    /// <summary>
    /// Unified update method that attaches or detaches based on EnableNoGpsCheck property.
    /// </summary>
    private void Update()
    {
        bool shouldAttach = _enableNoGpsCheck;

        // Because of this guard, setting true twice subscribes only once, and setting false while
        // detached does nothing.
        if (shouldAttach == _isAttached) return;

        _isAttached = shouldAttach;

        if (shouldAttach)
        {
            AttachToCameraManager();
        }
        else
        {
            DetachFromCameraManager();
        }
    }

    private void AttachToCameraManager()
    {
        if (_cameraManager == null) return;

        _cameraManager.CameraListChangedEvent += OnCameraListChanged;
        // Calls the handler directly with the current list, so cameras that are already connected
        // get subscribed, not only cameras added later.
        OnCameraListChanged(_cameraManager.CameraList);

        Logger.LogInformation("ImageFileCheckService: Attached to CameraManager for real-time checks");
    }

    private void DetachFromCameraManager()
    {
        if (_cameraManager == null) return;

        lock (_subscriptionLock)
        {
            foreach (string cameraId in _subscribedCameraIds.ToList())
            {
                // A proxy is found only through its id in the current list, so a camera that has
                // already left the list is not unsubscribed here, though its id is still cleared.
                if (_cameraManager.CameraList.TryGetValue(cameraId, out CameraProxy? camera))
                {
                    if (camera.ImagePreviewQueue != null)
                    {
                        camera.ImagePreviewQueue.PreviewReady -= OnPreviewReady;
                    }
                }
            }
            _subscribedCameraIds.Clear();
        }

        _cameraManager.CameraListChangedEvent -= OnCameraListChanged;
        Logger.LogInformation("ImageFileCheckService: Detached from CameraManager");
    }

    private void OnCameraListChanged(System.Collections.Concurrent.ConcurrentDictionary<string, CameraProxy> cameraList)
    {
        if (cameraList == null) return;

        lock (_subscriptionLock)
        {
            // Takes a snapshot of the ids so the removal pass can compare the subscribed set
            // against this list.
            var currentIds = new HashSet<string>(cameraList.Keys);

            // Subscribe to new cameras (with ImagePreviewQueue but not yet subscribed)
            foreach (var (cameraId, camera) in cameraList)
            {
                // A camera with no preview queue yet is skipped and tried again on the next list
                // change.
                if (!_subscribedCameraIds.Contains(cameraId) && camera.ImagePreviewQueue != null)
                {
                    camera.ImagePreviewQueue.PreviewReady += OnPreviewReady;
                    _subscribedCameraIds.Add(cameraId);
                    Logger.LogDebug($"ImageFileCheckService: Subscribed to camera {cameraId}");
                }
            }

            // Unsubscribe from removed cameras
            foreach (string cameraId in _subscribedCameraIds.Except(currentIds).ToList())
            {
                // An id that has left cameraList is not found in it, so in that case only the id
                // is removed from the set.
                if (cameraList.TryGetValue(cameraId, out CameraProxy? camera))
                {
                    if (camera.ImagePreviewQueue != null)
                    {
                        camera.ImagePreviewQueue.PreviewReady -= OnPreviewReady;
                    }
                }
                _subscribedCameraIds.Remove(cameraId);
                Logger.LogDebug($"ImageFileCheckService: Unsubscribed from camera {cameraId}");
            }
        }
    }

    private void OnPreviewReady(PreviewReadyEventArgs args)
    {
        if (args == null || string.IsNullOrEmpty(args.FilePath))
            return;

        // Auto-exposure captures are skipped, so they never raise the GPS alarm.
        if (args.CaptureContext.IsAutoExposure)
            return;

        try
        {
            RunChecks(args);
        }
        catch (Exception ex)
        {
            // A failed check is logged as a warning and not rethrown, so the exception does not
            // reach the preview queue that raised the event.
            Logger.LogWarning($"ImageFileCheckService: Failed to check image {args.FilePath}: {ex.Message}");
        }
    }
}
