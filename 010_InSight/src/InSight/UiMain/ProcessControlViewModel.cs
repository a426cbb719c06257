/*
 * Backs the process control strip: start and stop buttons, a spinning wheel whose colour shows the
 * processing state, a title, and an info text set from outside. Clicks become StartEvent,
 * StartAllEvent or StopEvent for a listener. The owner reports the actual state back through
 * Start, Stop, Cancel and IsAutoProcessingEnabled. State changes funnel into ControlWheels, which
 * picks the animation and colour. Keyboard events switch between processing selected images and
 * processing all images while Shift is held.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;

namespace InSight.UiMain
{
    internal class ProcessControlViewModel : PropertyChangedBase, IKeyboardHandler
    {
        public event Action StopEvent;
        public event Action StartEvent;
        public event Action StartAllEvent;

        public string StartToolTip { get; set; } = Strings.Lookup("Generic", "Start processing of selected images\nShift-click to process all images:");

        private bool _isVisible;
        private bool _isRunning;
        private bool _isAutoProcessingEnabled;
        private bool _willProcessAll;
        private Storyboard _wheelStoryBoard;
        private Image _wheelImage;
        private bool _isWheelsRunning;
        private string _title;
        private string _info = "";

        private Brush _wheelBrush = new SolidColorBrush(Color.FromRgb(187, 187, 187));
        private readonly Brush _wheelBrushRunning = Brushes.Red;
        private readonly Brush _wheelBrushStopped = new SolidColorBrush(Color.FromRgb(187, 187, 187));
        private readonly Brush _wheelBrushCancelling = Brushes.Orange;

        private Thickness _playThickness = new Thickness(0);

        private readonly string _titleNotAll = Strings.Lookup("Generic", "Processing:");
        private readonly string _titleAll = Strings.Lookup("Generic", "Processing All:");

        public ProcessControlViewModel()
        {
            // These assignments replace the initializer brushes, which readonly fields still allow
            // inside the constructor; FindResource throws on a missing key.
            _wheelBrushRunning = Application.Current.FindResource("ColorOKBrush") as Brush;
            _wheelBrushCancelling = Application.Current.FindResource("SelectionBrush") as Brush;
            _wheelBrushStopped = Application.Current.FindResource("ColorGrayBrush") as Brush;

            Title = _titleNotAll;
        }

        public void OnStart()
        {
            // Shift held at click time starts processing of all images instead of the selected
            // ones; Keyboard.IsKeyDown reads the live keyboard state.
            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
            {
                StartAllEvent?.Invoke();
            }
            else
            {
                StartEvent?.Invoke();
            }
        }

        public void OnStop()
        {
            // The wheel takes the cancelling colour before listeners handle StopEvent, and keeps
            // it until Stop or another state change runs ControlWheels.
            Cancel();
            StopEvent?.Invoke();    // Will cancel processing
        }

        public void Start()
        {
            IsRunning = true;
        }

        public void Stop()
        {
            IsRunning = false;
        }

        public void Cancel()
        {
            WheelColor = _wheelBrushCancelling;
        }

        /// <summary>
        /// Presses and releases both re-read the Shift modifier, so the title and play margin
        /// follow Shift while it is held.
        /// </summary>
        public void OnKeyDown(KeyEventArgs args)
        {
            UpdateTitle();
        }

        public void OnKeyUp(KeyEventArgs args)
        {
            UpdateTitle();
        }

        private void UpdateTitle()
        {
            WillProcessAll = (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
        }

        public void OnWheelsLoaded(Image wheelImage)
        {
            _wheelImage = wheelImage;
            ControlWheels();
        }

        private void StartWheels()
        {
            // The 4-second, endlessly repeating turn targets the image's RotateTransform and is
            // controllable so that Pause and Resume work later.
            if (_wheelStoryBoard == null && _wheelImage != null)
            {
                DoubleAnimation angleAnimation = new DoubleAnimation
                {
                    From = 0,
                    To =  360,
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
            else if (_isWheelsRunning == false)
            {
                _wheelStoryBoard?.Resume(_wheelImage);
                _isWheelsRunning = true;
            }
        }

        private void StopWheels()
        {
            // The title is refreshed from the current Shift state when the wheel pauses.
            if (_isWheelsRunning)
            {
                _wheelStoryBoard?.Pause(_wheelImage);
                _isWheelsRunning = false;
                UpdateTitle();
            }
        }

        private void ControlWheels()
        {
            // Checked in order: running spins in the running colour; otherwise enabled
            // auto-processing still spins, in the stopped colour; otherwise the wheel pauses in
            // the stopped colour.
            if (_isRunning)
            {
                StartWheels();
                WheelColor = _wheelBrushRunning;
            }
            else if (_isAutoProcessingEnabled)
            {
                StartWheels();
                WheelColor = _wheelBrushStopped;
            }
            else
            {
                StopWheels();
                WheelColor = _wheelBrushStopped;
            }
        }

        public string Info
        {
            get { return _info; }
            set
            {
                Set(ref _info, value);
            }
        }

        public bool IsRunning
        {
            get { return _isRunning;  }
            set
            {
                // Only a real change triggers the update, and ControlWheels is queued onto the UI
                // thread because it touches the storyboard and brushes.
                if (Set(ref _isRunning, value))
                {
                    Execute.OnUIThread(ControlWheels);
                }
            }
        }

        public bool IsVisible
        {
            get { return _isVisible; }
            set
            {
                Set(ref _isVisible, value);
            }
        }

        public bool IsAutoProcessingEnabled
        {
            get { return _isAutoProcessingEnabled; }
            set
            {
                // Unlike IsRunning, this calls ControlWheels directly on the calling thread.
                if (Set(ref _isAutoProcessingEnabled, value))
                {
                    ControlWheels();
                }
            }
        }

        public Thickness PlayMargin
        {
            get { return _playThickness; }
            set
            {
                Set(ref _playThickness, value);
            }
        }

        public bool WillProcessAll
        {
            get { return _willProcessAll; }
            set
            {
                // Margin and title are reapplied on every assignment, whether or not Set reported
                // a change. Shift shifts the play icon by a margin of -1 and shows the all-images
                // title.
                Set(ref _willProcessAll, value);

                if (_willProcessAll)
                {
                    PlayMargin = new Thickness(-1);
                    Title = _titleAll;
                }
                else
                {
                    PlayMargin = new Thickness(0);
                    Title = _titleNotAll;
                }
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

        public string Title
        {
            get { return _title; }
            set
            {
                Set(ref _title, value);
            }
        }
    }
}
