/*
 * Checks whether a camera offers hardware trigger forwarding and reads or writes it through
 * property 271u. IsHwTriggerAvailable first enables a feature pack on cameras that accept feature
 * pack requests, then reports whether the camera has a property spec for 271u. SetHwTrigger writes
 * the enum's number as the property's integer, and GetHwTrigger maps the integer back. Exceptions
 * are caught and turned into false or kTriggerUnknown.
 */
using P1Infrastructure.Logging;
using System;

namespace InSight.Camera.Services
{
    public class CameraHwTriggerService
    {
        /// <summary>
        /// The numbers are written to the camera as-is; kTriggerUnknown is a read result that
        /// SetHwTrigger refuses to write.
        /// </summary>
        public enum TriggerValue
        {
            kTriggerUnknown = -1,
            kTriggerDefault = 0,
            kTriggerOff = 1,
            kTriggerOn = 2,
        }

        public CameraHwTriggerService()
        {
        }

        /// <summary>
        /// Checks if HW trigger is available on the camera
        /// </summary>
        public bool IsHwTriggerAvailable(CameraProxy camera)
        {
            try
            {
                byte[] auth = new byte[] { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };
                // Cameras that reject feature pack requests report no support without attempting
                // to enable it.
                if (!camera.Camera.SupportsFeaturePackRequests())
                {
                    return false;
                }

                // The returned count is only logged as the number of properties added.
                var ret = camera.Camera.EnableFeaturePack(auth);
                Logger.LogDebug($"Camera {camera.NiceName}: Feature pack enabled. {ret} properties added");
                return VerifyProperty(camera);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to enable feature pack. Exception: {ex.Message}");
            }
            return false;
        }

        /// <summary>
        /// Support means the camera has a spec for property 271u; any exception counts as no
        /// support.
        /// </summary>
        private bool VerifyProperty(CameraProxy camera)
        {
            try
            {
                if (camera.Camera.PropertySpec(271u) != null)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
            }
            return false;
        }

        /// <summary>
        /// Sets the hardware trigger forwarding value to the camera
        /// </summary>
        public bool SetHwTrigger(CameraProxy camera, TriggerValue value)
        {
            try
            {
                // kTriggerUnknown is refused before the camera is touched.
                if (value == TriggerValue.kTriggerUnknown)
                {
                    Logger.LogWarning($"Unable to set HwTrigger for camera {camera.NiceName}. Invalid trigger value.");
                    return false;
                }

                var property = camera.Camera.Property(271u); // PropertyId.kForwardHwTriggering
                // A missing property returns false without a warning.
                if (property != null)
                {
                    property.IntValue = (long)value;
                    camera.Camera.SetProperty(271u, property);
                    return true;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to set HwTrigger for camera {camera.NiceName}. Exception: {ex.Message}");
            }
            return false;
        }

        /// <summary>
        /// Gets the hardware trigger forwarding value from the camera
        /// </summary>
        public TriggerValue GetHwTrigger(CameraProxy camera)
        {
            try
            {
                var property = camera.Camera.Property(271u); // PropertyId.kForwardHwTriggering
                if (property != null && property.IntValue != null)
                {
                    // 2 maps to kTriggerOn and 1 to kTriggerOff; any other integer, including 0,
                    // maps to kTriggerDefault.
                    switch (property.IntValue)
                    {
                        case 2:
                            return TriggerValue.kTriggerOn;
                        case 1:
                            return TriggerValue.kTriggerOff;
                        case null:
                            return TriggerValue.kTriggerUnknown;
                        default:
                            return TriggerValue.kTriggerDefault;
                    }
                }
            }
            catch (Exception ex)
            {
                return TriggerValue.kTriggerUnknown;
            }
            // Reached when the property is missing or has no integer value.
            return TriggerValue.kTriggerUnknown;
        }
    }
}
