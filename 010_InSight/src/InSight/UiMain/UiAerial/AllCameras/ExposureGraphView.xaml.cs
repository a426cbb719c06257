/*
 * Draws an exposure deviation graph: a WPF view whose XAML hosts a canvas, plus a view model that
 * draws grid lines on that canvas and keeps a short list of dots. The canvas reaches the view
 * model through its Loaded and SizeChanged handlers, and each call redraws all grid lines at the
 * canvas's current size. Dots are added with AddImage, which keeps only the newest few, and each
 * dot works out its own vertical position and colour from the deviation. The grid spans six EV
 * bands over the height, which matches how a dot maps deviation to height.
 */
using Caliburn.Micro;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;


namespace InSight.UiMain.UiAerial.AllCameras
{
    /// <summary>
    /// Interaction logic for ExposureGraphView.xaml
    /// </summary>
    public partial class ExposureGraphView : System.Windows.Controls.UserControl
    {
        public ExposureGraphView()
        {
            InitializeComponent();
        }
    }

    /// <summary>
    /// Holds the dot list shown in the graph and the canvas the grid lines are drawn on.
    /// </summary>
    internal class ExposureGraphViewModel : PropertyChangedBase
    {
        public ObservableCollection<ExposureDeviation> ExposureDeviationList { get; } = new ObservableCollection<ExposureDeviation>();

        private Canvas? _canvas;
        /// <summary>
        /// Upper limit on how many dots stay in ExposureDeviationList; older dots are dropped
        /// first.
        /// </summary>
        private int _maxNoOfDots = 3;

        public ExposureGraphViewModel()
        {
        }

        /// <summary>
        /// Appends the new dot and then removes from index 0 until the list is within the limit;
        /// with the default of 3, a fourth call drops the first dot.
        /// </summary>
        public ExposureDeviation AddImage(double exposureDeviation, double width, bool valid)
        {
            ExposureDeviation deviationObject = new ExposureDeviation(exposureDeviation, width, valid);
            ExposureDeviationList.Add(deviationObject);

            while (ExposureDeviationList.Count > _maxNoOfDots)
            {
                ExposureDeviationList.RemoveAt(0);
            }

            return deviationObject; // Return for width updates
        }

        public void OnCanvasLoaded(object sender, RoutedEventArgs e)
        {
            // Safe cast
            if (sender is Canvas canvas)
            {
                _canvas = canvas;
                Update();
            }
        }

        public void OnCanvasSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (sender is not Canvas canvas)
            {
                return;
            }
            _canvas = canvas;
            Update();
        }
        private void Update()
        {
            DrawGridLines();
        }

        /// <summary>
        /// Clears every child of the canvas, then adds one line and one label per band edge, so
        /// repeated calls never stack old lines.
        /// </summary>
        private void DrawGridLines()
        {
            // Assumes OnCanvasLoaded or OnCanvasSizeChanged has run; _canvas is null before that.
            _canvas.Children.Clear();

            double height = _canvas.ActualHeight;
            double width = _canvas.ActualWidth;

            // For now just support +/-3 EV

            double gap = height / 6.0;
            // The y position starts at 0 and grows by one sixth of the height per step, giving
            // five lines; on a 60 pixel canvas they sit at y = 10, 20, 30, 40 and 50.
            double x = 0.0;
            for (int i = -2; i <= 2; i++)
            {
                x += gap;

                var dashSpacing = new DoubleCollection
                {
                    40.0,  // length of dash
                    15    // gap size (adjust to taste)
                };

                // The centre line (0 EV) is drawn solid; the other four lines are dashed.
                if (i == 0)
                    dashSpacing = null;

                // Grid lin
                Line line = new Line
                {
                    X1 = 25,
                    X2 = width - 10,
                    Y1 = x,
                    Y2 = x,
                    Stroke = Brushes.LightGray,
                    StrokeThickness = 0.3,
                    StrokeDashArray = dashSpacing,
                };

                // Going down the canvas i runs from -2 to 2, so labels read +2, +1, 0, -1, -2 from
                // top to bottom.
                int labelValue = -i; // Invert for convenience (+ is over-exposed)
                var label = new System.Windows.Controls.TextBlock
                {
                    Text = $"{(labelValue > 0 ? $"+{labelValue}" : $"{labelValue}")}",
                    Foreground = Brushes.White,
                    FontSize = 10,
                    TextAlignment = TextAlignment.Right,
                    Width = 20,
                };

                Canvas.SetLeft(label, 2);      // move closer to edge
                // Lifts the 10 pt label by 8 pixels so that it sits on its line rather than below
                // it.
                Canvas.SetTop(label, x - 8);   // center vertically around the line

                _canvas.Children.Add(line);
                _canvas.Children.Add(label);
            }
        }


        public int NoOfDots
        {
            get { return _maxNoOfDots; }
            // Trims the list right away when the limit is lowered; raising it keeps the current
            // dots and lets later AddImage calls fill up to the new limit.
            set
            {
                _maxNoOfDots = value;
                // Remove old dots
                while (ExposureDeviationList.Count > _maxNoOfDots)
                {
                    ExposureDeviationList.RemoveAt(0);
                }
            }
        }

    }

    /// <summary>
    /// One dot on the graph: its vertical position and colour are fixed when it is created, and
    /// only the horizontal centre follows later Width changes.
    /// </summary>
    internal class ExposureDeviation : PropertyChangedBase
    {
        /// <summary>
        /// Dot diameter in pixels, used to centre the dot on its y position and to clamp it.
        /// </summary>
        public double DotSize { get; set; } = 10;

        private double _top = 0.0;
        /// <summary>
        /// Assumed graph height; with six EV bands it makes one EV equal 10 pixels.
        /// </summary>
        private double _height = 60.0;

        // Will be overridden
        private double _width = 355.0;

        /// <summary>
        /// Maps deviation to y with 0 at mid-height and positive values upward. Example with height
        /// 60: +1 EV gives 30 - 10 = 20, minus 5 for the dot radius gives Top = 15; +4 EV gives
        /// -15, which clamps to -5, and -4 EV clamps to 55, so at least half the dot stays inside.
        /// </summary>
        public ExposureDeviation(double deviation, double width, bool valid)
        {
            Width = width;

            // 0 -> middle
            // +2EV -> 2 transition bands above

            double top = Height / 2.0 - (deviation * Height / 6.0);

            double absDeviation = Math.Abs(deviation);

            // Make it match the correct position on the graph
            top -= DotSize / 2.0; // Middle of dot, increasing y is down. Positive deviation is up

            // No smaller than "smallest" dot shown outside of canvas
            Top = Math.Max(-DotSize / 2.0, top);

            // Cap movement to within canvas limits if exceeds
            this.Top = Math.Min(Height - DotSize / 2.0, Top);

            // Valid dots are red when more than 2.1 EV off and white otherwise; invalid dots get a
            // fully transparent brush, so they take a slot in the list without being visible.
            if (valid)
            {
                if (absDeviation > 2.1)
                {
                    Color = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xFF, 0x00, 0x00));
                }
                else if (absDeviation > 1.0)
                {
                    Color = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xFF, 0xFF, 0xFF));
                }
                else // Within 1EV
                {
                    Color = new SolidColorBrush(System.Windows.Media.Color.FromRgb(0xFF, 0xFF, 0xFF));
                }
            }
            else
            {
                // Dot is transparent
                Color = new SolidColorBrush(System.Windows.Media.Color.FromArgb(0x00, 0x00, 0x00, 0x00));
            }

        }

        public double Top
        {
            get => _top;
            set => Set(ref _top, value);
        }

        /// <summary>
        /// Horizontal centre of the dot is half the width it was given, and it is recomputed from
        /// the current width.
        /// </summary>
        public double Left => _width / 2.0;

        public SolidColorBrush Color { get; }

        /// <summary>
        /// Raises a change for Left as well, because Left is computed from _width and has no setter
        /// of its own.
        /// </summary>
        public double Width
        {
            get => _width;
            set
            {
                Set(ref _width, value);
                // Always follow
                NotifyOfPropertyChange(() => Left);
            }
        }

        public double Height
        {
            get => _height;
            set => Set(ref _height, value);
        }
    }
}
