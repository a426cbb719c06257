using P1Infrastructure.Logging;
using System;
using System.Threading;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Service for handling camera time synchronization independent of UI dependencies
    /// </summary>
    public class CameraTimeSyncService
    {
        /// <summary>
        /// Synchronizes the camera time to the system time
        /// </summary>
        /// <param name="camera">The camera proxy to sync time for</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool SyncTimeToCamera(CameraProxy camera)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            // Check if camera is available first
            if (!camera.Connected)
            {
                return false;
            }

            try
            {
                // Wait until next full second to ensure synchronization
                WaitForNextSecondBoundary();

                // Read right after the boundary wait, so the time sent is within about half a
                // second after a full second.
                string currentTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                string timeStr = currentTime;
                if (SetStringProperty(camera, /*P1.CameraSdk.PropertyId.kTime*/ 235, ref timeStr))
                {
                    Logger.LogInformation("Successfully set the camera time to " + currentTime);
                    return true;
                }
                else
                {
                    Logger.LogWarning($"Unable to set time in camera");
                    return false;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to set time on camera. Exception: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Sleeps until the next full second, then spins in 1 ms steps while the millisecond is
        /// above 500. Example: at .300 it sleeps 700 ms and lands near .000.
        /// </summary>
        private void WaitForNextSecondBoundary()
        {
            // Wait until the next full second to minimize drift
            DateTime currentTime = DateTime.Now;
            int sleepTime = 1000 - currentTime.Millisecond;
            if (sleepTime > 0 && sleepTime < 1000)
            {
                Thread.Sleep(sleepTime);
            }

            // Wait while still in the second half of the second
            while (DateTime.Now.Millisecond > 500)
            {
                Thread.Sleep(1);
            }
        }

        /// <summary>
        /// Same swap as AutoExposureService.SetIntProperty: on success, value receives the previous
        /// camera string. Any exception returns false.
        /// </summary>
        private bool SetStringProperty(CameraProxy camera, uint propertyId, ref string value)
        {
            try
            {
                var property = camera.Camera.Property(propertyId);
                if (property != null)
                {
                    string previousValue = value;
                    if (property.StringValue != null)
                    {
                        previousValue = property.StringValue;
                    }
                    property.StringValue = value;
                    camera.Camera.SetProperty(propertyId, property);
                    value = previousValue;
                    return true;
                }
            }
            catch (Exception ex)
            {
            }

            return false;
        }
    }
}
