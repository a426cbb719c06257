/*
 * Brings a camera into a working state using the injected services. SetupAndCheckCamera runs, in
 * order, time sync, hardware trigger configuration and a focus control check on a connected
 * camera. PrepareCameraProperties detects hardware trigger support and stores it on the camera;
 * the trigger configuration step only acts once that flag is true, so support has to be detected
 * first for forwarding to be set. Each failing step is logged and, while the camera is still
 * usable, raised as a camera alarm, and the remaining steps still run.
 */
using System;
using InSight.Camera.Alarms;
using InSight.EventGroups;
using P1.CameraSdk;
using P1Infrastructure.Logging;
using Array = System.Array;
using Execute = Caliburn.Micro.Execute;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Service for handling camera setup operations independent of UI dependencies
    /// </summary>
    public class CameraSetupService
    {
        private readonly CameraTimeSyncService _cameraTimeSyncService;
        private readonly CameraHwTriggerService _cameraHwTriggerService;
        private readonly FocusControlService _focusControlService;
        private readonly CameraEventGroup _cameraEventGroup;

        /// <summary>
        /// Initializes a new instance of the CameraSetupService class
        /// </summary>
        /// <param name="cameraTimeSyncService">Time sync service</param>
        /// <param name="cameraHwTriggerService">HW trigger service</param>
        /// <param name="focusControlService">Focus control service</param>
        /// <param name="cameraEventGroup">Camera event group</param>
        public CameraSetupService(
            CameraTimeSyncService cameraTimeSyncService,
            CameraHwTriggerService cameraHwTriggerService,
            FocusControlService focusControlService,
            CameraEventGroup cameraEventGroup)
        {
            _cameraTimeSyncService = cameraTimeSyncService ?? throw new ArgumentNullException(nameof(cameraTimeSyncService));
            _cameraHwTriggerService = cameraHwTriggerService ?? throw new ArgumentNullException(nameof(cameraHwTriggerService));
            _focusControlService = focusControlService ?? throw new ArgumentNullException(nameof(focusControlService));
            // Every dependency is required; a null one fails construction with
            // ArgumentNullException.
            _cameraEventGroup = cameraEventGroup ?? throw new ArgumentNullException(nameof(cameraEventGroup));
        }

        /// <summary>
        /// Sets up a camera after connection by syncing time, configuring HW trigger, verifying properties, and checking focus control
        /// </summary>
        /// <param name="camera">The camera proxy to set up</param>
        public void SetupAndCheckCamera(CameraProxy camera)
        {
            // Requires a non-null, connected camera with an SDK camera object; otherwise only a
            // warning is logged.
            if (!IsCameraUsable(camera))
            {
                Logger.LogWarning("CameraSetupService: Unable to set up camera. Camera is not connected.");
                return;
            }

            Logger.LogDebug($"CameraSetupService: Setting up camera {camera.NiceName}");

            // Sync time
            SyncTime(camera);

            // Setup HW trigger
            ApplyHwTriggerConfiguration(camera);

            // Verify properties
            VerifyProperties(camera);

            if (_focusControlService != null)
            {
                // The result is only logged; it does not change the camera.
                bool focusAvailable = _focusControlService.IsAvailable(camera);
                Logger.LogDebug($"SIL: Camera {camera.NiceName} Focus control available: {focusAvailable}");
            }

            Logger.LogDebug($"CameraSetupService: Finished setting up camera {camera.NiceName}");
        }

        /// <summary>
        /// Needs only the SDK camera object, not an active connection.
        /// </summary>
        public void PrepareCameraProperties(CameraProxy camera)
        {
            if (camera?.Camera == null)
            {
                return;
            }

            VerifyHwTrigger(camera);
        }

        /// <summary>
        /// A false result and an exception both become a failure report. The time service waits for
        /// a second boundary first, so this call can block for up to about a second.
        /// </summary>
        private void SyncTime(CameraProxy camera)
        {
            if (!IsCameraUsable(camera))
            {
                return;
            }

            try
            {
                if (!_cameraTimeSyncService.SyncTimeToCamera(camera))
                {
                    ReportFailure(camera, "Unable to synchronize camera time");
                }
            }
            catch (Exception ex)
            {
                ReportFailure(camera, "Unable to synchronize camera time", ex);
            }
        }

        private void VerifyHwTrigger(CameraProxy camera)
        {
            if (camera?.Camera == null)
            {
                return;
            }

            try
            {
                bool isSupported = _cameraHwTriggerService.IsHwTriggerAvailable(camera);
                // The support flag is assigned on the UI thread; ApplyHwTriggerConfiguration later
                // depends on it.
                Execute.OnUIThread(() => camera.IsHwTriggeringSupported = isSupported);
                Logger.LogDebug($"CameraSetupService: Camera {camera.NiceName} HW triggering supported: {isSupported}");
            }
            catch (Exception ex)
            {
                ReportFailure(camera, "Unable to verify HW trigger support", ex);
            }
        }

        /// <summary>
        /// Forwarding is switched on only when hardware synchronization is enabled and this
        /// camera's id equals the configured lead camera; every other case writes kTriggerOff. With
        /// sync enabled and lead "A", camera A gets On and camera B Off; with sync disabled, every
        /// camera gets Off.
        /// </summary>
        private void ApplyHwTriggerConfiguration(CameraProxy camera)
        {
            if (!IsCameraUsable(camera))
            {
                return;
            }

            if (!camera.IsHwTriggeringSupported)
            {
                return;
            }

            try
            {
                // An empty lead camera setting means no camera is treated as the lead.
                var isLeadCamera = !string.IsNullOrEmpty(_cameraEventGroup.LeadCamera.Data) &&
                                   camera.GetId() == _cameraEventGroup.LeadCamera.Data;
                var triggerValue = _cameraEventGroup.EnableHwSynchronization.Data && isLeadCamera
                    ? CameraHwTriggerService.TriggerValue.kTriggerOn
                    : CameraHwTriggerService.TriggerValue.kTriggerOff;

                if (_cameraHwTriggerService.SetHwTrigger(camera, triggerValue))
                {
                    Logger.LogDebug($"CameraSetupService: Camera {camera.NiceName} ForwardHwTrigger set to {triggerValue}");
                    // After a successful write, the camera's forwarding state is refreshed on the
                    // UI thread.
                    Execute.OnUIThread(camera.UpdateHwForwardTriggering);
                }
                else
                {
                    ReportFailure(camera, "Unable to set the hardware trigger forwarding");
                }
            }
            catch (Exception ex)
            {
                ReportFailure(camera, "Unable to set the hardware trigger forwarding", ex);
            }
        }

        private void VerifyProperties(CameraProxy camera)
        {
            if (!IsCameraUsable(camera))
            {
                return;
            }
        }

        /// <summary>
        /// Null-safe check shared by the setup steps and by ReportFailure.
        /// </summary>
        private bool IsCameraUsable(CameraProxy camera)
        {
            return camera != null && camera.Connected && camera.Camera != null;
        }

        /// <summary>
        /// Always logs, appending the exception message when there is one; an alarm is added only
        /// if the camera is still usable, so a failure after a disconnect is only logged.
        /// </summary>
        private void ReportFailure(CameraProxy camera, string message, Exception exception = null)
        {
            var exceptionMessage = exception == null ? string.Empty : $" Exception: {exception.Message}";
            Logger.LogWarning($"CameraSetupService: {message} on camera {camera.NiceName}.{exceptionMessage}");

            if (IsCameraUsable(camera))
            {
                camera.AlarmList.AddAlarm(AlarmId.CameraMessage, true, message);
            }
        }
    }
}
