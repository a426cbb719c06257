/*
 * Base view model for an aerial tab header. It holds a name, visibility hooks, a ready indicator,
 * an unsaved-image count with a colour-coded brush, and an alarm state. The constructor takes its
 * brushes from application resources, with fallback colours, and freezes them. Visibility changes
 * call the virtual OnVisible or OnInvisible hooks. Alarm visibility and flashing combine into
 * AlarmLevel, which raises AlarmEvent whenever it changes.
 */
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.Window;
using System;
using System.Windows;
using System.Windows.Media;

namespace InSight.UiMain.UiAerial
{
    internal class TabViewModel : PropertyChangedBase
    {
        private string _name;
        private bool _isVisible;
        /// <summary>
        /// Fully transparent until an indicator brush is assigned.
        /// </summary>
        private Brush _indicatorBrush = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
        private bool _isIndicatorFlashing;
        private bool _isIndicatorButtonEnabled;
        private int _noOfUnsavedImages = 0;
        private int _bufferSize = 16;
        private bool _isBufferVisible;
        /// <summary>
        /// Transparent white until NoOfUnsavedImages is first set.
        /// </summary>
        private Brush _unsavedImagesBrush = new SolidColorBrush(Color.FromArgb(0, 255, 255, 255));
        protected Brush _cyanBrush;
        protected Brush _greenBrush;
        protected Brush _redBrush;
        protected Brush _yellowBrush;
        private bool _isAlarmVisible;
        private bool _isAlarmFlashing = true;
        private int _alarmLevel;
        private Brush _alarmBrush;

        public TabViewModel(string name)
        {
            Name = name;
            // If a resource is not a Color, the cast gives null and the fallback colour is used.
            // Freeze makes each brush immutable so it can be shared across threads.
            _cyanBrush = new SolidColorBrush(Application.Current.FindResource("P1Cyan") as Color? ?? Color.FromRgb(0x00, 0xAE, 0xEF)); _cyanBrush.Freeze();
            _greenBrush = new SolidColorBrush(Application.Current.FindResource("Green") as Color? ?? Color.FromRgb(0x00, 0xAE, 0x00)); _greenBrush.Freeze();
            _redBrush = new SolidColorBrush(Application.Current.FindResource("Red") as Color? ?? Color.FromRgb(0xFF, 0x00, 0x00)); _redBrush.Freeze();
            _yellowBrush = new SolidColorBrush(Application.Current.FindResource("Yellow") as Color? ?? Color.FromRgb(0xFF, 0xEE, 0x00)); _yellowBrush.Freeze();
            BufferToolTip = Strings.Lookup("Camera", "Shows how many images in the camera's internal buffer");
            IndicatorToolTip = Strings.Lookup("Camera", "Green indicates camera is ready for capture");
            AlarmBrush = _redBrush;
        }

        protected virtual void OnVisible()
        {
        }
        protected virtual void OnInvisible()
        {
        }
        /// <summary>
        /// Maps alarm state to a level: hidden gives 0, visible and steady gives 1, visible and
        /// flashing gives 2. Flashing starts true, so showing the alarm yields 2.
        /// </summary>
        private void SendAlarmEvent()
        {
            if (_isAlarmVisible)
            {
                AlarmLevel = _isAlarmFlashing ? 2 : 1;
            }
            else
            {
                AlarmLevel = 0;
            }
        }
        /// <summary>
        /// Does nothing here; derived tabs can override it to add their own menu items.
        /// </summary>
        public virtual void PopulateMenu(Menu menu)
        {
        }

        public string Name
        {
            get => _name;
            set => Set(ref _name, value);
        }

        public bool IsVisible
        {
            get => _isVisible;
            set
            {
                // The hooks run only when the value actually changes, never on a repeated
                // assignment.
                if(Set(ref _isVisible, value))
                {
                    if(_isVisible)
                        OnVisible();
                    else
                        OnInvisible();
                }
            }
        }

        public Brush IndicatorBrush
        {
            get => _indicatorBrush;
            set => Set(ref _indicatorBrush, value);
        }
        public bool IsIndicatorFlashing
        {
            get => _isIndicatorFlashing;
            set => Set(ref _isIndicatorFlashing, value);
        }
        /// <summary>
        /// Colour bands: 0 to 3 cyan, 4 to 5 yellow, 6 and above red. The buffer is shown only
        /// above 1; e.g. 5 shows it in yellow. Brush and visibility update before the count itself
        /// notifies.
        /// </summary>
        public int NoOfUnsavedImages
        {
            get => _noOfUnsavedImages;
            set
            {
                IsBufferVisible = (value > 1);
                if (value <= 3)
                {
                    UnsavedImagesBrush = _cyanBrush;
                }
                else if(value <= 5)
                {
                    UnsavedImagesBrush = _yellowBrush;
                }
                else
                {
                    UnsavedImagesBrush = _redBrush;
                }
                Set(ref _noOfUnsavedImages, value);
            }
        }
        public int BufferSize
        {
            get => _bufferSize;
            set => Set(ref _bufferSize, value);
        }
        public Brush UnsavedImagesBrush
        {
            get => _unsavedImagesBrush;
            set
            {
                if(Set(ref _unsavedImagesBrush, value))
                {
                    // Freezes a brush assigned from outside when WPF allows it, so the stored
                    // brush can be used across threads.
                    if ((_unsavedImagesBrush != null) && _unsavedImagesBrush.CanFreeze)
                    {
                        _unsavedImagesBrush.Freeze();
                    }
                }
            }
        }
        public bool IsBufferVisible
        {
            get => _isBufferVisible;
            set => Set(ref _isBufferVisible, value);
        }
        public bool IsIndicatorButtonEnabled
        {
            get => _isIndicatorButtonEnabled;
            set => Set(ref _isIndicatorButtonEnabled, value);
        }
        public string BufferToolTip { get; }
        public string IndicatorToolTip { get; }

        public Brush AlarmBrush
        {
            get => _alarmBrush;
            set => Set(ref _alarmBrush, value);
        }
        public bool IsAlarmVisible
        {
            get => _isAlarmVisible;
            set
            {
                if (Set(ref _isAlarmVisible, value))
                {
                    SendAlarmEvent();
                }
            }
        }
        public bool IsAlarmFlashing
        {
            get => _isAlarmFlashing;
            set
            {
                if (Set(ref _isAlarmFlashing, value))
                {
                    SendAlarmEvent();
                }
            }
        }

        public int AlarmLevel
        {
            get => _alarmLevel;
            set
            {
                // Raised only on an actual change, on whichever thread set the property.
                if(Set(ref _alarmLevel, value))
                {
                    AlarmEvent?.Invoke(_alarmLevel);
                }
            }
        }
        public event Action<int> AlarmEvent;
    }
}
