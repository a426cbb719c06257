/*
 * Wraps one camera's image event. Each image raised by the CameraProxy increments a per-session
 * counter and is re-raised as CaptureImageReceivedEventArgs. The args carry the camera id, a
 * zero-based sequence number, and the camera's current capture sequence id and test flag. Dispose
 * detaches from the camera event.
 */
using InSight.Camera;
using System;

namespace InSight.CaptureManagement {

    class CaptureSession {
        uint _sequenceNumber;

        public CaptureSession( string cameraId, CameraProxy camera ) {
            CameraId = cameraId;
            Camera = camera;

            // Subscribe to camera's image event
            camera.ImageReceivedEvent += OnCameraImageReceived;
        }

        private void OnCameraImageReceived( object image ) {
            // The counter is incremented before the args are built, so the first image gets
            // SequenceNumber 0 while ImageCount becomes 1.
            _sequenceNumber++;
            LastImageTime = DateTime.UtcNow;

            var args = new CaptureImageReceivedEventArgs {
                CameraId = CameraId,
                Image = image,
                SequenceNumber = _sequenceNumber - 1, // 0-based index
                CaptureTime = LastImageTime,
                CaptureSequenceId = Camera.GetCurrentCaptureSequenceId(),
                IsHwTriggerTest = Camera.CurrentCaptureContext.IsHwTriggerTest,
            };

            ImageReceived?.Invoke( args );
        }

        public void Dispose() {
            Camera.ImageReceivedEvent -= OnCameraImageReceived;
        }

        public event Action<CaptureImageReceivedEventArgs>? ImageReceived;

        public string CameraId { get; }
        public CameraProxy Camera { get; }
        public uint ImageCount => _sequenceNumber;
        public DateTime LastImageTime { get; private set; }
    }
}
