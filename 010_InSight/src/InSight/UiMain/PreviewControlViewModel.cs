/*
 * Shows the state of the background preview generator: the number of queued images, a running flag
 * and a wheel image that spins and changes colour. Status events from the generator are marshalled
 * onto the UI thread, where they update the bound properties and start or pause the wheel. The
 * wheel animation can only be built once the view has passed its image in through OnWheelsLoaded.
 * The start and stop actions forward straight to the generator.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using Caliburn.Micro;
using InSight.Preview;
using P1Infrastructure.Localization;

namespace InSight.UiMain
{
    class PreviewControlViewModel : PropertyChangedBase
    {
        private readonly PreviewGenerator _previewGenerator;

        public string PreviewsTitle { get; set; } = Strings.Lookup("Generic", "Previews:");

        private string _noOfImagesInQueueText = "";
        private bool _previewsInQueue = false;
        private Storyboard _wheelStoryBoard;
        private Image _wheelImage;
        private bool _isWheelsRunning;

        private Brush _wheelBrush = new SolidColorBrush(Color.FromRgb(187, 187, 187));
        private Brush _wheelBrushRunning = Brushes.Red;
        private Brush _wheelBrushStopped = new SolidColorBrush(Color.FromRgb(187, 187, 187));

        public PreviewControlViewModel(PreviewGenerator previewGenerator)
        {
            _previewGenerator = previewGenerator;
            _previewGenerator.StatusEvent += OnPreviewGeneratorStatusChanged;

            // These application resources replace the default brushes; FindResource throws if a
            // key is missing, and a resource that is not a Brush gives null.
            _wheelBrushRunning = Application.Current.FindResource("ColorOKBrush") as Brush;
            _wheelBrushStopped = Application.Current.FindResource("ColorGrayBrush") as Brush;
        }

        private void OnPreviewGeneratorStatusChanged(bool isRunning, int noOfFilesInQueue)
        {
            Execute.OnUIThread(() =>
            {
                NoOfImagesInQueueText = $"{noOfFilesInQueue}";
                PreviewsInQueue = noOfFilesInQueue > 0;
                // IsRunning has no backing field and reads the generator directly, so its change
                // has to be announced by hand.
                NotifyOfPropertyChange(nameof(IsRunning));

                // The wheel spins only while the generator runs and something is queued; running
                // with 0 queued pauses it and shows the stopped colour.
                if (isRunning && PreviewsInQueue)
                {
                    StartWheels();
                }
                else
                {
                    StopWheels();
                }
            });
        }

        public void OnStart()
        {
            _previewGenerator.Start();
        }

        public void OnStop()
        {
            _previewGenerator.Stop();
        }

        /// <summary>
        /// Status events that arrive before the view has loaded cannot animate, so the wheel is
        /// started here if the generator is already busy.
        /// </summary>
        public void OnWheelsLoaded(Image wheelImage)
        {
            _wheelImage = wheelImage;
            if (IsRunning && PreviewsInQueue)
            {
                StartWheels();
            }
        }

        private void StartWheels()
        {
            // Built once: the image turns from 0 to 360 degrees every 4 seconds, forever, through
            // its RotateTransform; isControllable lets later Pause and Resume calls act on it.
            if (_wheelStoryBoard == null && _wheelImage != null)
            {
                DoubleAnimation angleAnimation = new DoubleAnimation
                {
                    From = 0,
                    To = 360,
                    Duration = TimeSpan.FromSeconds(4),
                    RepeatBehavior = RepeatBehavior.Forever
                };

                _wheelStoryBoard = new Storyboard();
                Storyboard.SetTarget(angleAnimation, _wheelImage);
                Storyboard.SetTargetProperty(angleAnimation, new PropertyPath("(UIElement.RenderTransform).(RotateTransform.Angle)"));

                _wheelStoryBoard.Children.Add(angleAnimation);
                _wheelStoryBoard?.Begin(_wheelImage, isControllable: true);

                _isWheelsRunning = true;
            }
            else if (_wheelStoryBoard != null && _isWheelsRunning == false)
            {
                _wheelStoryBoard?.Resume(_wheelImage);
                _isWheelsRunning = true;
            }

            WheelColor = _wheelBrushRunning;
        }

        private void StopWheels()
        {
            // Pausing rather than stopping keeps the current angle, so the next start resumes from
            // there; the colour switches to stopped either way.
            if (_isWheelsRunning)
            {
                _wheelStoryBoard?.Pause(_wheelImage);
                _isWheelsRunning = false;
            }

            WheelColor = _wheelBrushStopped;
        }

        public string NoOfImagesInQueueText
        {
            get { return _noOfImagesInQueueText; }
            set
            {
                Set(ref _noOfImagesInQueueText, value);
            }
        }

        public bool IsRunning => _previewGenerator.IsRunning;

        public bool PreviewsInQueue
        {
            get { return _previewsInQueue; }
            set
            {
                Set(ref _previewsInQueue, value);
            }
        }

        public Brush WheelColor
        {
            get { return _wheelBrush; }
            set
            {
                Set(ref _wheelBrush, value);
            }
        }
    }
}
