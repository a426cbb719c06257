using InSight.EventGroups;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Factory class for creating camera service instances
    /// </summary>
    public static class CameraServicesFactory
    {
        /// <summary>
        /// Creates a camera firmware service instance
        /// </summary>
        /// <returns>CameraFirmwareService instance</returns>
        public static CameraFirmwareService CreateFirmwareService()
        {
            return new CameraFirmwareService();
        }

        /// <summary>
        /// Creates a camera time sync service instance
        /// </summary>
        /// <returns>CameraTimeSyncService instance</returns>
        public static CameraTimeSyncService CreateTimeSyncService()
        {
            return new CameraTimeSyncService();
        }

        /// <summary>
        /// Creates a camera property service instance
        /// </summary>
        /// <returns>CameraPropertyService instance</returns>
        public static CameraPropertyService CreatePropertyService()
        {
            return new CameraPropertyService();
        }

        /// <summary>
        /// Creates a camera HW trigger service instance
        /// </summary>
        /// <returns>CameraHwTriggerService instance</returns>
        public static CameraHwTriggerService CreateHwTriggerService()
        {
            return new CameraHwTriggerService();
        }

        /// <summary>
        /// Creates a focus control service instance
        /// </summary>
        /// <returns>FocusControlService instance</returns>
        public static FocusControlService CreateFocusControlService()
        {
            return new FocusControlService();
        }

        /// <summary>
        /// Creates a camera setup service instance with dependencies
        /// </summary>
        /// <param name="cameraTimeSyncService">Time sync service</param>
        /// <param name="cameraHwTriggerService">HW trigger service</param>
        /// <param name="focusControlService">Focus control service</param>
        /// <param name="cameraEventGroup">Camera event group</param>
        /// <returns>CameraSetupService instance</returns>
        public static CameraSetupService CreateSetupService(
            CameraTimeSyncService cameraTimeSyncService,
            CameraHwTriggerService cameraHwTriggerService,
            FocusControlService focusControlService,
            CameraEventGroup cameraEventGroup)
        {
            return new CameraSetupService(
                cameraTimeSyncService,
                cameraHwTriggerService,
                focusControlService,
                cameraEventGroup);
        }
    }
}
