/*
 * Models one camera lane in the all-cameras aerial view: a rolling list of image previews sized to
 * fit the list control, plus exposure controls bound to the connected camera. The constructor
 * subscribes to the aerial camera view model's property and connection events. A connection builds
 * or clears the exposure control models, and a property change refreshes whichever one matches.
 * AddImage appends previews and trims the oldest ones. CalculateMaxImages sets the preview cap
 * from the list width and the first preview's width; it runs when the width changes and on the
 * second preview if no cap has been computed yet.
 */
using Caliburn.Micro;
using InSight.UiMain.UiCamera;
using InSight.Camera;
using P1Infrastructure.Logging;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;

namespace InSight.UiMain.UiAerial.AllCameras
{
    internal class CameraLaneViewModel : PropertyChangedBase
    {
        private AerialCameraViewModel _aerialCameraViewModel;
        private string _serialNo;
        /// <summary>
        /// Preview cap used until CalculateMaxImages succeeds; it also limits the list when the
        /// width is still unknown.
        /// </summary>
        private int _maxImages = 3;
        /// <summary>
        /// Becomes true only after a calculation that had at least one preview and a width above 0.
        /// It gates only the call from AddImage, not the one from the width setter.
        /// </summary>
        private bool _isMaxImagesCalculated = false;
        private double _imageListWidth;

        public ObservableCollection<PreviewViewModel> PreviewList { get; } = new ObservableCollection<PreviewViewModel>();

        public CameraLaneViewModel(AerialCameraViewModel aerialCameraViewModel)
        {
            _aerialCameraViewModel = aerialCameraViewModel;
            ExposureGraphViewModel = new ExposureGraphViewModel();
            // Lane-level preview with no image and an empty path, sharing the lane's exposure
            // graph with every preview added later.
            PreviewViewModel = new PreviewViewModel(null, ExposureGraphViewModel, "");
            Id = aerialCameraViewModel.CameraProxy.Id;
            SerialNo = aerialCameraViewModel.CameraProxy.SerialNo;
            // Falls back to the proxy name when the serial number is null or empty; later updates
            // from the camera events assign SerialNo directly, without this fallback.
            if(string.IsNullOrEmpty(SerialNo))
            {
                SerialNo = aerialCameraViewModel.CameraProxy.Name;
            }

            _aerialCameraViewModel.PropertyChangedEvent += OnPropertyChanged;
            _aerialCameraViewModel.CameraConnectedEvent += OnCameraConnected;
        }
        public void AddImage(CameraImageViewModel cameraImageViewModel, string fullPath)
        {
            PreviewList.Add(new PreviewViewModel(cameraImageViewModel, ExposureGraphViewModel, fullPath));

            // Check if we can calculate max images
            if (PreviewList.Count==2 && !_isMaxImagesCalculated)
            {
                // Two previews are needed here, and CalculateMaxImages itself also requires a
                // nonzero ImageListWidth before it changes anything.
                CalculateMaxImages();
            }

            // Remove old images
            while (PreviewList.Count > _maxImages)
            {
                // Drops from index 0, the oldest preview; e.g. with a cap of 3, adding a fourth
                // image removes the first one.
                PreviewList.RemoveAt(0);
            }
        }
        /// <summary>
        /// Every camera property event refreshes SerialNo, then re-notifies only the exposure model
        /// whose PropertyId matches. These models are created in OnCameraConnected.
        /// </summary>
        private void OnPropertyChanged(CameraProxy cameraProxy, uint propertyId)
        {
            SerialNo = cameraProxy.SerialNo;
            if (IsoPropertyModel.PropertyId == propertyId)
            {
                IsoPropertyModel.Notify(null);
            }
            if (ShutterTimePropertyModel.PropertyId == propertyId)
            {
                ShutterTimePropertyModel.Notify(null);
            }
            if (AperturePropertyModel.PropertyId == propertyId)
            {
                AperturePropertyModel.Notify(null);
            }
            if (ExposureCompensationPropertyModel.PropertyId == propertyId)
            {
                ExposureCompensationPropertyModel.Notify(null);
            }
            if (ExposureProgramPropertyModel.PropertyId == propertyId)
            {
                ExposureProgramPropertyModel.Notify(null);
            }
        }
        private void OnCameraConnected(CameraProxy cameraProxy, bool isConnected)
        {
            if (isConnected)
            {
                SerialNo = cameraProxy.SerialNo;
                // Each control is bound to the camera with a numeric property id and a display
                // label.
                IsoPropertyModel = new ExposureControlViewModel(cameraProxy.Camera, 120u, "ISO:");
                ShutterTimePropertyModel = new ExposureControlViewModel(cameraProxy.Camera, 1002u, "Tv:");
                AperturePropertyModel = new ExposureControlViewModel(cameraProxy.Camera, 1003u, "Av:");
                ExposureCompensationPropertyModel = new ExposureControlViewModel(cameraProxy.Camera, 1004u, "");
                ExposureProgramPropertyModel = new ExposureProgramViewModel(cameraProxy.Camera, 1000u, "Auto");
                // The compensation control is the only one told to hide itself when the property
                // is read-only.
                ExposureCompensationPropertyModel.HideIfReadonly = true;
            }
            else
            {
                IsoPropertyModel = null;
                ShutterTimePropertyModel = null;
                AperturePropertyModel = null;
                ExposureCompensationPropertyModel = null;
                ExposureProgramPropertyModel = null;
            }
            // The exposure models are plain auto-properties that raise no change notification
            // themselves, so the view learns of the new or null instances only through these
            // calls.
            NotifyOfPropertyChange(() => IsoPropertyModel);
            NotifyOfPropertyChange(() => ShutterTimePropertyModel);
            NotifyOfPropertyChange(() => AperturePropertyModel);
            NotifyOfPropertyChange(() => ExposureCompensationPropertyModel);
            NotifyOfPropertyChange(() => ExposureProgramPropertyModel);
            Logger.LogDebug($"OnCameraConnected {cameraProxy.SerialNo} Connected={isConnected}");
        }
        /// <summary>
        /// Takes the width from a SizeChangedEventArgs; any other argument type is ignored.
        /// </summary>
        public void OnImageListSizeChanged(EventArgs e)
        {
            if (e is System.Windows.SizeChangedEventArgs sizeArgs)
            {
                ImageListWidth = sizeArgs.NewSize.Width;
            }
        }
        /// <summary>
        /// Supplies the initial width from the ListView's ActualWidth once it has loaded, before
        /// any size change arrives.
        /// </summary>
        public void OnImageListLoaded(object sender, object e)
        {
            if (sender is ListView listView)
            {
                ImageListWidth = listView.ActualWidth;
            }
        }
        /// <summary>
        /// Fits as many previews as the width allows; e.g. width 700 and preview width 200 give
        /// 3.5, truncated to 3. A width of 150 gives 0, which is raised to 1. The result also sets
        /// the graph's NoOfDots. With no previews or a zero width, the previous cap stays and only
        /// the log line runs.
        /// </summary>
        private void CalculateMaxImages()
        {
            // Check if we can calculate max images
            if (PreviewList.Any() && (ImageListWidth > 0))
            {
                var wImage = PreviewList[0].Width;
                double xMargins = 0;
                int max = (int)Math.Truncate((ImageListWidth - xMargins) / wImage);

                // Make sure max
                max = Math.Max(1, max);

                _maxImages = max;
                while (PreviewList.Count > _maxImages)
                {
                    PreviewList.RemoveAt(0);
                }
                ExposureGraphViewModel.NoOfDots = max;

                _isMaxImagesCalculated = true;
            }
            Logger.LogDebug($"Max={_maxImages}");
        }

        public string Id { get; private set; }
        public string SerialNo
        {
            get => _serialNo;
            private set
            {
                Set(ref _serialNo, value);
            }
        }

        public AerialCameraViewModel AerialCameraViewModel => _aerialCameraViewModel;
        public PreviewViewModel PreviewViewModel { get; }
        /// <summary>
        /// Recalculates only when Set reports a real change, so repeated identical widths do not
        /// trim the list again.
        /// </summary>
        public double ImageListWidth
        {
            get => _imageListWidth;
            set
            {
                if (Set(ref _imageListWidth, value))
                {
                    CalculateMaxImages();
                }
            }
        }
        public ExposureGraphViewModel ExposureGraphViewModel { get; private set; }
        public ExposureControlViewModel IsoPropertyModel { get; set; }
        public ExposureControlViewModel ShutterTimePropertyModel { get; set; }
        public ExposureControlViewModel AperturePropertyModel { get; set; }
        public ExposureControlViewModel ExposureCompensationPropertyModel { get; set; }
        public ExposureProgramViewModel ExposureProgramPropertyModel { get; set; }
        /// <summary>
        /// Always true; nothing in this class changes it.
        /// </summary>
        public bool IsWritable => true;
    }
}
