/*
 * Presents one camera proxy as a list entry with its name, connection details, a connection LED,
 * an Open/Close toggle and a remove action. Callbacks supplied by the owner do the actual open,
 * close and remove work; this class only logs and forwards. When the proxy raises ChangedEvent,
 * Update re-notifies the bound properties so the entry redraws from the proxy's current state.
 */
using System;
using System.Windows.Media;
using Caliburn.Micro;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using InSight.Camera;

namespace InSight.UiMain.UiCamera
{
    internal class CameraProxyViewModel : PropertyChangedBase
    {
        /// <summary>
        /// Static brushes are shared by every entry; only the choice between them changes per
        /// camera.
        /// </summary>
        private static readonly Brush _connectedColor = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#13CE66"));
        private static readonly Brush _disconnectedColor = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#D3DCE6"));

        private readonly CameraProxy _cameraProxy;
        private Action<CameraProxy> _onOpen;
        private Action<CameraProxy> _onClose;
        private Action<CameraProxy> _onRemove;
        private DateTime? _lastCaptureTime;

        public CameraProxyViewModel(CameraProxy cameraProxy, Action<CameraProxy> onOpen, Action<CameraProxy> onClose, Action<CameraProxy> onRemove)
        {
            _cameraProxy = cameraProxy;
            _cameraProxy.ChangedEvent += Update;
            _onOpen = onOpen;
            _onClose = onClose;
            _onRemove = onRemove;
        }

        public void OnOpenClose()
        {
            // Chooses by the proxy's current connection state, so the same button opens a closed
            // camera and closes an open one.
            if (CameraIsConnected)
                Close();
            else
                Open();
        }

        public void Open() // public for code
        {
            Logger.LogInformation("Open {0}", CameraName);
            _onOpen(_cameraProxy);
        }

        public void Close() // public for code
        {
            Logger.LogInformation("Close {0}", CameraName);
            _onClose(_cameraProxy);
        }

        /// <summary>
        /// Subscribed to the proxy's ChangedEvent. CameraIsConnected is not notified itself, but
        /// LedColor and ButtonText, which derive from it, are.
        /// </summary>
        public void Update()
        {
            NotifyOfPropertyChange(() => CameraIsAvailable);
            NotifyOfPropertyChange(() => CameraName);
            NotifyOfPropertyChange(() => CameraConnectionType);
            NotifyOfPropertyChange(() => CameraId);
            NotifyOfPropertyChange(() => CameraIpAddress);
            NotifyOfPropertyChange(() => LedColor);
            NotifyOfPropertyChange(() => ButtonText);
        }

        public void OnRemove()
        {
            _onRemove(_cameraProxy);
        }

        public void OnEdit()
        {
        }

        public string CameraName { get => _cameraProxy.Name; }
        public bool CameraIsAvailable { get => _cameraProxy.Available; }
        public string CameraConnectionType { get => _cameraProxy.Connection; }
        public string CameraIpAddress { get => _cameraProxy.IpAddress; }
        public string CameraSerialNo { get => _cameraProxy.SerialNo; }
        /// <summary>
        /// USB cameras are identified by serial number, other cameras by IP address.
        /// </summary>
        public string CameraId { get => _cameraProxy.IsUsb ? _cameraProxy.SerialNo : _cameraProxy.IpAddress; }
        public bool CameraIsConnected { get => _cameraProxy.Connected; }
        public bool CameraIsUsb { get => _cameraProxy.IsUsb; }
        public Brush LedColor { get => (CameraIsConnected)?_connectedColor:_disconnectedColor; }
        public CameraProxy CameraProxy { get => _cameraProxy; }
        public string ButtonText { get => CameraIsConnected ? Strings.Lookup("Camera", "Close") : Strings.Lookup("Camera", "Open"); }
        public string RemoveButtonText { get => Strings.Lookup("Camera", "Remove"); }

        public DateTime? LastCaptureTime
        {
            get => _lastCaptureTime;
            private set => Set(ref _lastCaptureTime, value);
        }

        /// <summary>
        /// Set already notifies when the time changes. The explicit notification also fires when
        /// the same time is passed again.
        /// </summary>
        public void UpdateLastCaptureTime(DateTime captureTime)
        {
            LastCaptureTime = captureTime;
            NotifyOfPropertyChange(() => LastCaptureTime);
        }
    }
}
