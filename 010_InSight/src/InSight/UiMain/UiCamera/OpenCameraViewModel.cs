/*
 * Wraps one opened camera: it builds a property browser and an image view for the camera and
 * passes the browser's connection changes on through its own ConnectedEvent. A disconnect or an
 * explicit OnClose detaches from the browser, closes it and calls the owner's close callback with
 * the proxy.
 */
using System;
using System.Windows;
using Caliburn.Micro;
using InSight.Camera;
using InSight.CaptureManagement;
using InSight.Project;
using InSight.EventGroups;
using IKeyboardHandler = P1WindowsFoundation.KeyboardManager.IPreviewKeyboardHandler;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;

namespace InSight.UiMain.UiCamera
{
    class OpenCameraViewModel : PropertyChangedBase
    {
        private CameraProxy _cameraProxy;
        private Action<CameraProxy> _onClose;

        public event Action<bool> ConnectedEvent;
        /// <summary>
        /// The optional capture manager is only passed on to the image view model.
        /// </summary>
        public OpenCameraViewModel(IKeyboardHandler keyboardHandler, IWindowManager windowManager, CameraProxy cameraProxy, Action<CameraProxy> onClose, CameraEventGroup cameraEventGroup, Action<string> onImageReceived, Action<string, bool> selectImageForViewing, CaptureManager? captureManager = null)
        {
            _cameraProxy = cameraProxy;
            _onClose = onClose;

            PropertyModel = new PropertyBrowserViewModel(keyboardHandler, windowManager, cameraProxy);
            ImageModel = new CameraImageViewModel(cameraProxy, cameraEventGroup.CaptureFolder, onImageReceived, selectImageForViewing, captureManager);
            PropertyModel.ConnectedEvent += OnCameraConnectedChange;
        }

        public void OnClose()
        {
            // Detaches before closing the browser, so any connection change raised during Close no
            // longer reaches this object.
            PropertyModel.ConnectedEvent -= OnCameraConnectedChange;
            PropertyModel.Close(true);
            _onClose(_cameraProxy);
        }

        private void OnCameraConnectedChange(bool isConnected)
        {
            // OnClose runs before ConnectedEvent fires. An owner that unsubscribes in its close
            // callback, as CameraViewModel does, therefore never receives this false.
            if (!isConnected)
            {
                OnClose();
            }

            ConnectedEvent?.Invoke(isConnected);
        }

        public CameraProxy CameraProxy { get { return _cameraProxy; } }

        public PropertyBrowserViewModel PropertyModel { get; private set; }
        public CameraImageViewModel ImageModel { get; private set; }
        public string CameraName => _cameraProxy.Name;
        public string CameraId => _cameraProxy.GetId();
        public string CameraSerialNo => _cameraProxy.SerialNo;
        public string CameraConnectionType => _cameraProxy.Connection;

        public string CloseText => Strings.Lookup("Camera", "Close");
    }
}
