/*
 * Extends the camera proxy view model for a known camera, with an editable nice name and an
 * "expected" flag. Both values are read from and written straight to the CameraProxy, with a
 * change notification on each write. It also provides localized labels and tooltips.
 */
using Caliburn.Micro;
using InSight.Camera;
using InSight.UiMain.UiCamera;
using P1Infrastructure.Localization;
using P1WindowsFoundation.UiMessageBox;
using System;
using System.Windows.Controls;
using System.Windows.Input;

namespace InSight.UiMain.UiAerial
{
    internal class KnownCameraViewModel : CameraProxyViewModel
    {
        private readonly CameraProxy _cameraProxy;
        private bool _isExpectedEnabled = true;

        public KnownCameraViewModel(CameraProxy cameraProxy, 
            Action<CameraProxy> onOpen, 
            Action<CameraProxy> onClose, 
            Action<CameraProxy> onRemove)
            : base(cameraProxy, onOpen, onClose, onRemove)
        {
            _cameraProxy = cameraProxy;
        }

        /// <summary>
        /// Enter pushes the TextBox text into its binding source at once instead of waiting for
        /// focus loss, then clears keyboard focus.
        /// </summary>
        public void NiceNameKeyDown(KeyEventArgs e, TextBox source)
        {
            if (e.Key == Key.Enter)
            {
                source.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
                Keyboard.ClearFocus();
            }
        }
        public bool IsExpected
        {
            get => _cameraProxy.IsExpected;
            set
            {
                _cameraProxy.IsExpected = value;
                NotifyOfPropertyChange(() => IsExpected);
            }
        }
        public bool IsExpectedEnabled
        {
            // Stays true while the camera is expected, so a set flag can still be cleared even
            // when _isExpectedEnabled is false.
            get => _isExpectedEnabled || IsExpected;
            set => Set(ref _isExpectedEnabled, value);
        }

        public string NiceName
        {
            get => _cameraProxy.NiceName;
            set
            {
                _cameraProxy.NiceName = value;
                NotifyOfPropertyChange(() => NiceName);
            }
        }

        public string NameToolTip => Strings.Lookup("Camera", "Name can be edited");
        public string ExpectedText => Strings.Lookup("Camera", "Expected");
        public string ExpectedToolTip => Strings.Lookup("Camera", "Expect this camera and try to connect automatically");
        public string AvailableText => Strings.Lookup("Camera", "Available");
    }
}
