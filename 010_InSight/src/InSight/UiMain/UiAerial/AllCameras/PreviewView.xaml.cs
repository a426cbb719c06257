/*
 * Shows a preview tile for one captured image: a thumbnail, metadata text at the corners, and a
 * matching dot in a shared exposure graph. The constructor reads the image view model once and
 * formats ISO, aperture, shutter, capture time and GPS into the bindable corner strings. The graph
 * dot needs the tile's width, which arrives later through the Loaded and SizeChanged handlers;
 * each width change either adds the dot once or moves the existing one. Opening the image is
 * passed on to the image view model together with the stored file path.
 */
using System;
using System.Globalization;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

using Caliburn.Micro;

using InSight.Project;
using InSight.UiMain.UiCamera;
using InSight.UiStatusBar;

using P1Infrastructure.Localization;

namespace InSight.UiMain.UiAerial.AllCameras
{
    /// <summary>
    /// Interaction logic for PreviewView.xaml
    /// </summary>
    public partial class PreviewView : System.Windows.Controls.UserControl
    {
        public PreviewView()
        {
            InitializeComponent();
        }
    }

    /// <summary>
    /// Updated only from the constructor; the corner strings are plain auto-properties, so changes
    /// are announced by explicit notifications.
    /// </summary>
    internal class PreviewViewModel : PropertyChangedBase
    {
        private BitmapImage? _thumbnail;
        private ExposureGraphViewModel _exposureGraphViewModel;
        public string MetaDataTopLeft { get; set; } = "";
        public string MetaDataTopCenter { get; set; } = "";
        public string MetaDataTopRight { get; set; } = "";
        public string MetaDataBottomLeft { get; set; } = "";
        public string MetaDataBottomCenter { get; set; } = "";
        public string MetaDataBottomRight { get; set; } = "";

        /// <summary>
        /// The dot this preview owns in the shared graph; null until a width is known.
        /// </summary>
        private ExposureDeviation _exposureDeviationObject;
        private bool _isExposureDeviationValid;
        private float _exposureDeviation;

        private double _width;

        private string _fullPath;

        /// <summary>
        /// A null image view model leaves the preview empty, with no thumbnail and no metadata.
        /// </summary>
        public PreviewViewModel(CameraImageViewModel cameraImageViewModel, ExposureGraphViewModel exposureGraphViewModel, string fullPath)
        {
            _exposureGraphViewModel = exposureGraphViewModel;

            if (cameraImageViewModel != null)
            {
                Update(cameraImageViewModel, fullPath);
            }
        }

        private CameraImageViewModel _cameraImageViewModel;

        private void Update(CameraImageViewModel cameraImageViewModel, string fullPath)
        {
            _cameraImageViewModel = cameraImageViewModel;
            _fullPath = fullPath;
            Thumbnail = cameraImageViewModel.Thumbnail;

            
            ImageMetaData metaData = cameraImageViewModel.MetaData;

            Thumbnail = cameraImageViewModel.Thumbnail;

            string shutter = "N/A";
            if (!double.IsNaN(metaData.ShutterSpeed))
            {
                // ShutterSpeed is treated as a base-2 exponent, and the result is rounded up to a
                // multiple of 10. Example: 9 gives 512, which becomes 520, shown as "1/520"; 7
                // gives 128, shown as "1/130".
                int speed = (int)Math.Pow(2, metaData.ShutterSpeed);
                speed = (speed % 10 != 0) ? (speed + (10 - speed % 10)) : speed;
                shutter = "1/" + speed.ToString("F0");
            }

            StringBuilder sb = new StringBuilder();
            string separator = "  ";
            // A zero ISO and a NaN aperture are both shown as "N/A".
            sb.AppendFormat("ISO: {0}", metaData.Iso != 0 ? (object)metaData.Iso : "N/A");
            sb.AppendFormat(separator);
            sb.AppendFormat("Av: {0}", !double.IsNaN(metaData.Aperture) ? "f/" + metaData.Aperture.ToString("0.0") : "N/A");
            sb.AppendFormat(separator);
            sb.AppendFormat("Tv: {0}", shutter);

            if (!string.IsNullOrEmpty(metaData.CustomInformation))
            {
                sb.AppendFormat(separator);
                sb.AppendFormat("Custom: {0}", metaData.CustomInformation);
            }

            MetaDataTopLeft = sb.ToString();
            sb.Clear();

            // Requires a date and a time separated by a space; split[1] is read without a check.
            var split = metaData.DateTimeOriginal.Split(" ");

            // 2024:07:24 12:39:32 -> 2024/07/24 12:39:32 -> DateTime.
            var dateString = $"{split[0].Replace(":", "/")} {split[1]}";
            // Parses the timestamp as UTC and keeps only the time of day for the top-right corner.
            dateString = DateTime.Parse(
                dateString,
                CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal
            ).ToString("HH:mm:ss");
            sb.AppendFormat("{0}", dateString);

            MetaDataTopRight = sb.ToString();

            string lat = $"Lat: {metaData.Latitude:F3}°";
            string lon = $"Long: {metaData.Longitude:F3}°";
            string alt = $"Alt: {metaData.Altitude:F2}m";

            string time = $"Time: {metaData.GpsTimeStampUTC:T}";

            // The deviation is stored only when valid; otherwise _exposureDeviation keeps its
            // previous value and the dot is added as invalid.
            if (cameraImageViewModel.ExposureDeviationValid)
            {
                _isExposureDeviationValid = true;
                _exposureDeviation = cameraImageViewModel.ExposureDeviation;

                // The graph needs a positive width to place the dot; until one is known the dot is
                // added later from UpdateExposureDeviation.
                if (Width > 0)
                {
                    _exposureGraphViewModel.AddImage(_exposureDeviation, Width, true);
                }
            }
            else
            {
                if (Width > 0)
                {
                    _exposureGraphViewModel.AddImage(_exposureDeviation, Width, false);
                }
            }

            var smallFloat = 0.0001;
            // Treats the image as having no position when latitude, longitude and altitude are all
            // below 0.0001; in that case the bottom-right time is left empty.
            if (metaData.Longitude < smallFloat && metaData.Latitude < smallFloat && metaData.Altitude < smallFloat)
            {
                StatusBar.Status("No GPS", 10);
                MetaDataBottomLeft = "No GPS data";
            }
            else
            {
                MetaDataBottomLeft = $"{lat} {lon} {alt}";
                MetaDataBottomRight = time;
            }


            // All six corner strings are announced, including the centre ones, which stay at their
            // initial empty value.
            NotifyOfPropertyChange(() => MetaDataTopLeft);
            NotifyOfPropertyChange(() => MetaDataTopCenter);
            NotifyOfPropertyChange(() => MetaDataTopRight);
            NotifyOfPropertyChange(() => MetaDataBottomLeft);
            NotifyOfPropertyChange(() => MetaDataBottomCenter);
            NotifyOfPropertyChange(() => MetaDataBottomRight);

        }

        /// <summary>
        /// Adds the dot (valid or transparent) only once and afterwards just moves it on width
        /// changes.
        /// </summary>
        private void UpdateExposureDeviation()
        {
            if (_isExposureDeviationValid)
            {
                if (_exposureDeviationObject == null)
                {
                    _exposureDeviationObject = _exposureGraphViewModel.AddImage(_exposureDeviation, Width, true);
                }
                else
                {
                    // Later width changes only move the existing dot by updating its Width, which
                    // also refreshes its Left.
                    _exposureDeviationObject.Width = Width;
                }
            }
            else
            {
                if (_exposureDeviationObject == null)
                {
                    _exposureDeviationObject = _exposureGraphViewModel.AddImage(_exposureDeviation, Width, false);
                }
                else
                {
                    _exposureDeviationObject.Width = Width;
                }
            }
        }

        /// <summary>
        /// Takes the new width from a size change; any other event argument type is ignored.
        /// </summary>
        public void OnPreviewSizeChanged(EventArgs e)
        {
            if (e is System.Windows.SizeChangedEventArgs sizeChangedEventArgs)
            {
                Width = sizeChangedEventArgs.NewSize.Width;
            }
        }

        public void OnPreviewLoaded(object sender, object e)
        {
            var border = sender as Border;
            if (border != null)
            {
                // The preview's width counts the border's left and right margins as well as its
                // actual width.
                Width = border.ActualWidth + border.Margin.Left + border.Margin.Right;
            }
        }

        public void OnOpenImage()
        {
            // Does nothing when the preview was created without an image view model.
            _cameraImageViewModel?.OnOpenImage(_fullPath);
        }

        public BitmapImage? Thumbnail
        {
            get => _thumbnail;
            set
            {
                Set(ref _thumbnail, value);
                // The two dependent properties are computed from _thumbnail, so they are announced
                // by name whenever the thumbnail changes.
                NotifyOfPropertyChange("IsThumbnailAvailable");
                NotifyOfPropertyChange("NoPreviewAvailable");
            }
        }

        public bool IsThumbnailAvailable => _thumbnail != null;

        public string NoPreviewText { get; set; } = Strings.Lookup("Generic", "No Preview Available");
        /// <summary>
        /// True only when a thumbnail exists but is narrower than 10 pixels; a null thumbnail does
        /// not count.
        /// </summary>
        public bool NoPreviewAvailable => Thumbnail != null && Thumbnail.Width < 10;

        public double Width
        {
            get => _width;
            set
            {
                // UpdateExposureDeviation runs only when Set reports an actual change, so setting
                // the same width again does not touch the graph.
                if (Set(ref _width, value))
                {
                    UpdateExposureDeviation();
                }
            }
        }

    }
}
