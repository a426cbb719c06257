/*
 * Backs one camera's capture panel. It relays manual capture triggers, runs auto exposure with a
 * progress bar, and keeps the capture folder, preview thumbnail and exposure indicator bound to
 * the view. File names of new captures arrive from the proxy's receiver thread through
 * ImageReceived, which filters out test and auto-exposure frames before passing the path to the
 * owner's callback. Finished previews arrive separately through OnPreviewReady and are applied on
 * the UI thread. The ImageFolder setter validates a folder, hands it to the receiver thread and
 * stores it in the project data event. Dispose detaches the receiver and preview subscriptions.
 */
using Caliburn.Micro;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using InSight.Camera;
using InSight.Definitions;
using InSight.UiMain.UiProgressBar;
using InSight.Camera.Threads;
using InSight.CaptureManagement;
using InSight.Project;
using InSight.UiStatusBar;
using System;
using System.Linq.Expressions;
using System.IO;
using System.Windows.Media.Imaging;
using InSight.Camera.Services;
using System.Windows.Input;
using System.Windows.Data;
using System.Windows.Forms;
using StatusBar = InSight.UiStatusBar.StatusBar;

namespace InSight.UiMain.UiCamera
{
    /// <summary>
    /// Implements IDataEventHandler so that changes to the project capture folder can be applied
    /// again through HandleDataEvent.
    /// </summary>
    class CameraImageViewModel : PropertyChangedBase, IDataEventHandler, IDisposable
    {
        #region  member vars

        public string CaptureText { get; set; } = Strings.Lookup("Generic", "Capture");
        public string CaptureFolderLabel { get; set; } = Strings.Lookup("Generic", "Capture Folder:");
        public string BrowseText { get; set; } = Strings.Lookup("Generic", "...");
        public string NoPreviewText { get; set; } = Strings.Lookup("Generic", "No Preview Available");
        public string FullPath { get; private set; } = "";
        private bool _disposed;

        private CameraProxy _cameraProxy;
        private DataEvent<string> _captureFolder;
        private CameraImageReceiverThread _imageReceiverThread;

        private System.Windows.Media.Imaging.BitmapImage _thumbnail;
        /// <summary>
        /// Full path of the most recent preview, set in OnPreviewReady and opened by the
        /// parameterless OnOpenImage. It is null until the first preview arrives, and File.Exists
        /// treats null as a missing file.
        /// </summary>
        private string _lastReceivedImage;
        private Action<string> _onImageReceived;
        private Action<string, bool> _selectImageForViewing;

        private float _exposureDeviation;
        private bool _exposureDeviationValid;
        private const double KExposureDeviationLimit = 2;
        private double _exposurePointOffset;

        private ICancelableProgressBar _progress;

        private AutoExposureService _autoExposureService;
        private CaptureManager _captureManager;

        #endregion

        /// <summary>
        /// The capture manager defaults to null. OnCapture calls it without a check, so a null
        /// manager makes capture show the error popup, while the ImageFolder setter then skips the
        /// uniqueness check.
        /// </summary>
        public CameraImageViewModel(CameraProxy cameraProxy, DataEvent<string> captureFolder, Action<string> onImageReceived, Action<string, bool> selectImageForViewing, CaptureManager captureManager= null)
        {
            _cameraProxy = cameraProxy;
            _captureFolder = captureFolder;
            _onImageReceived = onImageReceived;
            _selectImageForViewing = selectImageForViewing;
            _captureManager = captureManager;

            // Cached so that Dispose unsubscribes from the same receiver thread that was
            // subscribed here, and so the capture metrics can be read directly.
            _imageReceiverThread = _cameraProxy.ImageReceiverThread;
            _imageReceiverThread.Subscribe(ImageReceived);

            _cameraProxy.ImagePreviewQueue.PreviewReady += OnPreviewReady;

            // Create Auto Exposure Service
            _autoExposureService = new AutoExposureService(cameraProxy);
            _autoExposureService.Progress += OnAutoExposureProgress;
            _autoExposureService.Completed += OnAutoExposureCompleted;
            
            // Runs the full setter. A missing or non-unique folder already produces a status
            // message and popup here, before the check below adds its own prompt.
            ImageFolder = captureFolder.Data;
            // Directory.Exists returns false for null or empty strings, so either test alone
            // rejects them. The prompt passes OnBrowseImageFolder as its callback so the user can
            // pick a folder.
            if (!Directory.Exists(ImageFolder) || string.IsNullOrEmpty(ImageFolder))
            {
                PopupMessage.ShowOK(MessageNumber.NoMessageNumber, "Camera Capture Folder", "Please specify a capture folder that exists", OnBrowseImageFolder);
            }
        }

        ~CameraImageViewModel()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Keeps a second Dispose call from unsubscribing twice.
            if (!_disposed)
            {
                // Unsubscribing happens only on an explicit Dispose. On the finalizer path the
                // proxy and its queue are not touched.
                if (disposing)
                {
                    _imageReceiverThread?.Unsubscribe(ImageReceived);
                    _cameraProxy.ImagePreviewQueue.PreviewReady -= OnPreviewReady;
                }
                _disposed = true;
            }
        }

        #region Events

        public event Action<CameraImageViewModel, CameraProxy, string> ImageReceivedEvent;
        private enum EventId
        {
            kImageFolder,
        }

        #endregion

        #region Data Events

        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            // Other client ids are ignored. Assigning through ImageFolder checks the folder again
            // and hands it to the receiver thread.
            switch (clientId)
            {
                case 0: // Global Capture Folder for project
                    ImageFolder = _captureFolder.Data;
                    break;
            }
        }

        #endregion

        #region Menu Event

        public void OnCapture()
        {
            try
            {
                // When the camera is disconnected, the trigger is skipped without any popup.
                if (_cameraProxy.Connected)
                {
                    // Mark manual capture trigger for latency measurement
                    _imageReceiverThread?.Metrics?.RecordManualTrigger();
                    
                    // Triggers only this camera's id. The string tags the source of the capture.
                    _captureManager.TriggerCapture(new[] { _cameraProxy.Id }, "ManualCapture");
                }
            }
            catch (System.Exception)
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Camera Error", "Unable to trigger camera. Is it still connected?");
            }
        }

        /// <returns>true if capture started</returns>
        private bool DoCapture()
        {
            try
            {
                // Returns false without trying when the camera is disconnected or the folder is
                // missing. Exceptions are logged as warnings, not shown to the user.
                if (_cameraProxy.Connected && Directory.Exists(ImageFolder))
                {
                    _cameraProxy.StartCapture(Guid.Empty);
                    return true;
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Unable to trigger capture. Exception: " + e.Message);
            }
            return false;
        }

        public void OnAutoExposure()
        {
            // A second click during a run is ignored, so only one progress bar exists at a time.
            if (_autoExposureService.IsRunning)
                return;

            // The bar is created only if the service accepts the start. Its maximum of 5 matches
            // the count passed to Start, and the first step is shown at once as Image 1.
            if (_autoExposureService.Start(5))
            {
                var caption = Strings.Lookup("Camera", "Auto Exposure");
                _progress = UiProgressBar.ProgressBar.Create(caption, null);
                _progress.SetMax(5);
                _progress.UpdateProgress(1, "Image 1");
            }
        }

        private void OnAutoExposureProgress(int current, int total)
        {
            // _progress stays null until the first accepted start, so these callbacks use
            // null-conditional calls.
            _progress?.UpdateProgress(1, $"Image {current}");
        }

        private void OnAutoExposureCompleted()
        {
            _progress?.Close();
        }

        public void OnOpenImage()
        {
            // Does nothing if no preview has arrived yet or the file has since been removed.
            if (File.Exists(_lastReceivedImage))
            {
                _selectImageForViewing(_lastReceivedImage, true);
            }
        }

        public void OnOpenImage(string fullPath)
        {
            if (File.Exists(fullPath))
            {
                _selectImageForViewing(fullPath, true);
            }
        }

        public void OnBrowseImageFolder()
        {
            using (FolderBrowserDialog fbd = new FolderBrowserDialog())
            {
                // The dialog opens at the current folder. A chosen path goes through the full
                // validation in the ImageFolder setter, and Cancel leaves the folder unchanged.
                fbd.SelectedPath = ImageFolder;
                var res = fbd.ShowDialog();
                if (res == System.Windows.Forms.DialogResult.OK)
                {
                    ImageFolder = fbd.SelectedPath;
                }
            }
        }

        public void TextBoxEnterUpdate(ActionExecutionContext context)
        {
            var args = context.EventArgs as System.Windows.Input.KeyEventArgs;
            if (!(context.Source is System.Windows.Controls.TextBox textBox))
            {
                return;
            }

            // Only Return commits. The binding source is updated explicitly, then focus is
            // cleared. A text box with no binding on Text is left alone.
            if (args.Key == Key.Return)
            {
                var property = System.Windows.Controls.TextBox.TextProperty;

                var binding = BindingOperations.GetBindingExpression(textBox, property);
                if (binding != null)
                {
                    binding.UpdateSource();
                    Keyboard.ClearFocus();
                }
            }
        }

        #endregion

        #region Camera

        public void ImageReceived(string folder, string fileName, CaptureContext captureContext)
        {
            // Don't handle Hardware trigger test captures
            if (captureContext.IsHwTriggerTest)
            {
                return;
            }

            // Ignore images during auto exposure (unless it's the final completion)
            if (captureContext.IsAutoExposure && captureContext.AutoExposureRemainingImages > 0)
            {
                StatusText = "Received image ignored (AutoExposure): " + fileName;
                return;
            }

            // Example: an auto-exposure frame with 2 images remaining is dropped above. The last
            // one, with 0 remaining, gets a status line and a latency record, but the check below
            // keeps it from the received-image callback.
            StatusText = "Received image: " + fileName;
            var path = System.IO.Path.Combine(folder, fileName);
            
            // Calculate latency metrics immediately on image receive
            _imageReceiverThread?.Metrics?.CalculateAndRecordTriggerLatency();
            
            // Skip filmstrip add during auto exposure
            if (!captureContext.IsAutoExposure)
            {
                _onImageReceived?.Invoke(path);
            }
        }

        private void OnPreviewReady(PreviewReadyEventArgs args)
        {
            // Whichever thread raises PreviewReady, these assignments run on the UI thread, where
            // the bound properties and the BitmapImage are used.
            Caliburn.Micro.Execute.OnUIThread(() =>
            {
                Thumbnail = args.Thumbnail;
                MetaData = args.MetaData;
                ExposureDeviation = args.ExposureDeviation;
                ExposureDeviationValid = args.ExposureDeviationValid;
                _lastReceivedImage = args.FilePath;
                // Listeners are notified after the bound state is updated, so they see the new
                // thumbnail and metadata.
                ImageReceivedEvent?.Invoke(this, _cameraProxy, args.FilePath);
            });
        }

        #endregion

        #region Bound Properties

        public BitmapImage Thumbnail
        {
            get => _thumbnail;
            set
            {
                Set(ref _thumbnail, value);
                // Both derived properties depend on Thumbnail, so they are notified again on every
                // assignment.
                NotifyOfPropertyChange(() => IsThumbnailAvailable);
                NotifyOfPropertyChange(() => NoPreviewAvailable);
            }
        }

        public string ImageFolder
        {
            get => _cameraProxy.ImageDirectory;
            set
            {
                string msg = string.Empty;
                if (Directory.Exists(value))
                {
                    if (_captureManager?.ValidateImageFolder(_cameraProxy, value) ?? true)
                    {
                        // The project data event is written only after the receiver thread accepts
                        // the folder, so a refused folder never reaches the project.
                        if (_imageReceiverThread.SetImageFolder(value))
                        {
                            _captureFolder.Data = value;
                        }
                        else
                        {
                            msg = "Could not set capture folder to " + value;
                        }
                    }
                    else
                    {
                        msg = "Folder " + value + " is not unique";
                    }
                }
                else
                {
                    msg = "Folder " + value + " does not exist";
                }
                // Each of the three failures produces both a status line and a popup. Success is
                // silent.
                if (!string.IsNullOrEmpty(msg))
                {
                    StatusText = msg;
                    PopupMessage.Show(MessageNumber.NoMessageNumber, "Camera " + _cameraProxy.NiceName + " Image Folder", msg);
                }
                // Raised even when the value was rejected, so bound controls read the getter
                // again. The getter takes the folder from the proxy, not from the rejected value.
                NotifyOfPropertyChange(() => ImageFolder);
            }
        }

        public bool IsThumbnailAvailable { get => (Thumbnail != null); }

        public string StatusText
        {
            set
            {
                // Each message is prefixed with the camera id so that lines from several cameras
                // can be told apart. The property has no getter and only forwards.
                StatusBar.Status((_cameraProxy.GetId() + " " + value), 10);
            }
        }

        public ImageMetaData MetaData { get; private set; }
        /// <summary>
        /// True only for a thumbnail narrower than 10 units. With no thumbnail it is false, and
        /// IsThumbnailAvailable covers that case.
        /// </summary>
        public bool NoPreviewAvailable => Thumbnail != null && Thumbnail.Width < 10;

        public bool ExposureDeviationValid
        {
            get => _exposureDeviationValid;
            set
            {
                Set(ref _exposureDeviationValid, value);
            }
        }

        public float ExposureDeviation
        {
            get => _exposureDeviation;
            set
            {
                // The offset is recomputed only when the deviation actually changes. The deviation
                // d is clamped to [-2, 2] and mapped to 44 + 20·d, giving a range of 4 to 84. For
                // example, 1.5 gives 74, 3 clamps to 84 and -5 clamps to 4.
                if (Set(ref _exposureDeviation, value))
                {
                    ExposurePointOffset = 44 + 20 * Math.Max(-KExposureDeviationLimit, Math.Min(KExposureDeviationLimit, _exposureDeviation));
                }
            }
        }

        public double ExposurePointOffset
        {
            get => _exposurePointOffset;
            set
            {
                Set(ref _exposurePointOffset, value);
            }
        }

        #endregion

        #region Actions

        public bool IsEnabled => true;
        public bool IsWritable => true;
        
        /// <summary>
        /// Gets the current capture metrics for this camera
        /// </summary>
        public CaptureMetrics GetCaptureMetrics()
        {
            // Null when there is no receiver thread or the thread has no metrics.
            return _imageReceiverThread?.Metrics;
        }

        #endregion
    }
}
