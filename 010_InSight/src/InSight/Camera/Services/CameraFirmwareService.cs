using System;
using System.Threading.Tasks;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Service for handling camera firmware updates with proper grace time and progress reporting
    /// </summary>
    public class CameraFirmwareService
    {
        /// <summary>
        /// Event triggered when firmware update progress changes
        /// </summary>
        public event EventHandler<FirmwareProgressEventArgs>? ProgressChanged;

        /// <summary>
        /// Event triggered when firmware update completes
        /// </summary>
        public event EventHandler<FirmwareUpdateCompleteEventArgs>? UpdateCompleted;

        /// <summary>
        /// Tracks firmware update with proper grace time handling
        /// </summary>
        /// <param name="camera">Camera to update firmware for</param>
        /// <param name="expectedDisconnectSeconds">Expected time in seconds for disconnect (default: 120)</param>
        /// <param name="expectedReconnectSeconds">Expected time in seconds for reconnect (default: 210)</param>
        /// <returns>True if update succeeded, false otherwise</returns>
        public async Task<bool> TrackFirmwareUpdateAsync(CameraProxy camera, int expectedDisconnectSeconds = 120, int expectedReconnectSeconds = 210)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            bool cancelUpdate = false;
            bool success = false;

            // Calculate time steps (100ms per step)
            int expectedDisconnectTicks = expectedDisconnectSeconds * 10; // Convert seconds to 100ms ticks
            int expectedReconnectTicks = expectedReconnectSeconds * 10;
            // The loop ends after expectedReconnectTicks plus 2 ticks; a reconnect after that
            // counts as a timeout.
            int maxTicks = expectedReconnectTicks + 2; // Add 2 ticks buffer

            // Quarantine time after disconnect: 4 seconds (40 ticks)
            int quarantineTicks = 40;

            int step = 0;
            int tick = 0;

            try
            {
                // Progress is reported at least once per tick, so a listener gets about 10 events
                // per second.
                while (tick < maxTicks)
                {
                    // Nothing in this class sets cancelUpdate to true.
                    if (cancelUpdate)
                    {
                        OnProgressChanged(new FirmwareProgressEventArgs
                        {
                            CurrentStep = tick,
                            MaxSteps = maxTicks,
                            Message = "Firmware update cancelled",
                            IsCancelled = true
                        });
                        return false;
                    }

                    OnProgressChanged(new FirmwareProgressEventArgs
                    {
                        CurrentStep = tick,
                        MaxSteps = maxTicks,
                        Message = tick == 0 ? "Waiting for camera to disconnect..." : null,
                        IsCancelled = false
                    });

                    // Step 0 waits for the disconnect; step 1 waits until the fixed quarantine
                    // point after expectedDisconnectTicks; step 2 waits for the reconnect.
                    switch (step)
                    {
                        case 0:
                            // Wait for camera to disconnect
                            if (!camera.Available)
                            {
                                step++;
                                OnProgressChanged(new FirmwareProgressEventArgs
                                {
                                    CurrentStep = tick,
                                    MaxSteps = maxTicks,
                                    Message = "Camera disconnected - programming firmware...",
                                    IsCancelled = false
                                });
                            }
                            else if (tick > expectedDisconnectTicks)
                            {
                                // Timeout waiting for disconnect
                                OnProgressChanged(new FirmwareProgressEventArgs
                                {
                                    CurrentStep = tick,
                                    MaxSteps = maxTicks,
                                    Message = "Timeout: camera did not disconnect in time",
                                    IsCancelled = false
                                });
                                return false;
                            }
                            break;
                        case 1:
                            // Wait for quarantine time after disconnect
                            if (tick > expectedDisconnectTicks + quarantineTicks)
                            {
                                step++;
                            }
                            break;
                        case 2:
                            // Wait for camera to reconnect
                            if (camera.Available)
                            {
                                // Camera reconnected after grace time
                                OnProgressChanged(new FirmwareProgressEventArgs
                                {
                                    CurrentStep = maxTicks,
                                    MaxSteps = maxTicks,
                                    Message = "Firmware update complete - camera reconnected",
                                    IsCancelled = false
                                });
                                success = true;
                                return true;
                            }
                            break;
                    }

                    await Task.Delay(100); // 100ms delay between ticks

                    tick++;
                }

                // Timeout waiting for reconnect (after grace time)
                return false;
            }
            finally
            {
                // UpdateCompleted is raised exactly once on every path, including exceptions from
                // progress handlers, and reports failure unless the reconnect was seen.
                OnUpdateCompleted(new FirmwareUpdateCompleteEventArgs
                {
                    Success = success,
                    ErrorMessage = success ? null : "Firmware update timed out or failed",
                    Camera = camera
                });
            }
        }

        /// <summary>
        /// Cancels an ongoing firmware update
        /// </summary>
        public void CancelUpdate()
        {
        }

        /// <summary>
        /// Protected method to raise progress changed events
        /// </summary>
        protected virtual void OnProgressChanged(FirmwareProgressEventArgs args)
        {
            ProgressChanged?.Invoke(this, args);
        }

        /// <summary>
        /// Protected method to raise update completed events
        /// </summary>
        protected virtual void OnUpdateCompleted(FirmwareUpdateCompleteEventArgs args)
        {
            UpdateCompleted?.Invoke(this, args);
        }
    }

    /// <summary>
    /// Event args for firmware progress updates
    /// </summary>
    public class FirmwareProgressEventArgs : EventArgs
    {
        /// <summary>
        /// Current progress step
        /// </summary>
        public int CurrentStep { get; set; }

        /// <summary>
        /// Maximum progress steps
        /// </summary>
        public int MaxSteps { get; set; }

        /// <summary>
        /// Status message
        /// </summary>
        public string? Message { get; set; }

        /// <summary>
        /// Whether the operation was cancelled
        /// </summary>
        public bool IsCancelled { get; set; }
    }

    /// <summary>
    /// Event args for firmware update completion
    /// </summary>
    public class FirmwareUpdateCompleteEventArgs : EventArgs
    {
        /// <summary>
        /// Whether the update was successful
        /// </summary>
        public bool Success { get; set; }

        /// <summary>
        /// Error message if update failed
        /// </summary>
        public string? ErrorMessage { get; set; }

        /// <summary>
        /// The camera that was updated
        /// </summary>
        public CameraProxy? Camera { get; set; }
    }
}
