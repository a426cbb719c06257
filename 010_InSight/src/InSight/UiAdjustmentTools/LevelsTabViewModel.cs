/*
 * Drives a levels control drawn over a histogram. Three draggable markers (black, white and
 * midtone) are each held as a two-point line, with a 10-by-10 handle square and a text value.
 * Mouse handlers, text-bound properties and the Initialize, GetAuto and Reset entry points all
 * move these lines. They then pass through the BlackValue, WhiteValue and MidtoneValue setters,
 * which clamp the text, snap the line to the entered level and call SignalChange. SignalChange
 * turns pixel positions into 0–255 levels and raises OnChanged unless _isInitializing is set. The
 * midtone is stored as _scaledMidtone, a fraction of the distance from the black–white centre
 * toward black, so it is placed again whenever black or white moves.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Media;
using P1WindowsFoundation.Histogram;
using System.Windows;
using Caliburn.Micro;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Data;
using Controls = System.Windows.Controls;
using System.Linq.Expressions;
using System.Text.RegularExpressions;
using P1Infrastructure.Logging;

namespace InSight.UiAdjustmentTools
{
    /// <summary>
    /// The Screen base supplies NotifyOfPropertyChange, Set and GetView, used throughout. WhiteLine
    /// and MidtoneLine are plain auto-properties, so each assignment to them is followed by an
    /// explicit notification.
    /// </summary>
    internal class LevelsTabViewModel : Screen
    {
        /// <summary>
        /// Position and size of a handle square. Every producer here makes it 10 by 10, with X and
        /// Y offset by 5 so it is centred on the second point of its line.
        /// </summary>
        public class RectItem
        {
            public double X { get; set; }
            public double Y { get; set; }
            public double Width { get; set; }
            public double Height { get; set; }
        }

        /// <summary>
        /// Each collection holds at most one RectItem, because every update clears it before adding
        /// the handle, so a bound items control draws a single square.
        /// </summary>
        public ObservableCollection<RectItem> BlackPoint { get; set; } = new ObservableCollection<RectItem>();
        public ObservableCollection<RectItem> WhitePoint { get; set; } = new ObservableCollection<RectItem>();
        public ObservableCollection<RectItem> MidtonePoint { get; set; } = new ObservableCollection<RectItem>();

        /// <summary>
        /// Raised from SignalChange only while _isInitializing is false. It carries no data, so
        /// handlers read ScaledBlackPoints, ScaledWhitePoints and ScaledMidtonePoints.
        /// </summary>
        public event Action OnChanged;

        // internal state
        private bool _mouseDown;
        /// <summary>
        /// Despite its name, OnMouseMove overwrites this with the current pointer position on every
        /// move while the button is held.
        /// </summary>
        private Point _mouseDownPosition;

        /// <summary>
        /// Midtone offset in -1..1, where 0 puts the midtone halfway between black and white, 1 on
        /// the black line and -1 on the white line. For example, with black at 0, white at 200 and
        /// 0.5, the midtone sits at 100 - 100*0.5 = 50.
        /// </summary>
        private double _scaledMidtone = 0;

        // Lines
        private PointCollection _black;

        /// <summary>
        /// Last text shown for each level; the property setters may rewrite these to the clamped
        /// value.
        /// </summary>
        private string _blackValue;
        private string _whiteValue;
        private string _midtoneValue;

        /// <summary>
        /// Builds five evenly spaced axis ticks from the histogram size resources; a missing or
        /// non-double resource leaves that list empty. Reset then places the markers. OnChanged has
        /// no subscribers yet at this point, so the SignalChange calls reached inside Reset raise
        /// nothing.
        /// </summary>
        public LevelsTabViewModel()
        {
            List<double> xTicks = [];
            try
            {
                var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                if (widthRes is double w)
                {
                    xTicks.Add(0);
                    // With a width of 400 the ticks are 0, 100, 200, 300 and 400.
                    xTicks.Add(w / 4);
                    xTicks.Add(w / 2);
                    xTicks.Add(w / 4 * 3);
                    xTicks.Add(w);
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
            }

            List<double> yTicks = [];
            try
            {
                var heightRes = System.Windows.Application.Current.FindResource("HistogramInLevelsHeight");
                if (heightRes is double h)
                {
                    yTicks.Add(0);
                    yTicks.Add(h / 4);
                    yTicks.Add(h / 2);
                    yTicks.Add(h / 4 * 3);
                    yTicks.Add(h);
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramInLevelsHeight");
            }

            this.HistogramView = new HistogramViewModel(xTicks, yTicks);
            this.Reset();
        }

        /// <summary>
        /// Grabs the handle lying within 10 px horizontally of the pointer, testing midtone first,
        /// then white, then black, so where handles overlap the midtone wins. The Move flag set
        /// here locks OnMouseMove to that handle. Capturing the mouse keeps move and up events
        /// arriving after the pointer leaves the element. If no handle is near, no flag is set and
        /// OnMouseMove picks one later.
        /// </summary>
        public void OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            UIElement element = sender as UIElement;

            _mouseDown = true;

            Point mousePos = e.GetPosition(element);
            if (mousePos.X < MidtoneLine[1].X + 10 && mousePos.X > MidtoneLine[1].X - 10) { MoveMidtone = true; }
            else if (mousePos.X < WhiteLine[1].X + 10 && mousePos.X > WhiteLine[1].X - 10) { MoveWhite = true; MoveMidtone = false; }
            else if (mousePos.X < BlackLine[1].X + 10 && mousePos.X > BlackLine[1].X - 10) { MoveBlack = true; MoveMidtone = false; MoveWhite = false; }

            element.CaptureMouse();
        }

        /// <summary>
        /// Ends the drag by clearing all three lock flags. It then reports the final positions
        /// using the histogram view's rendered width, the same width OnMouseMove clamps against.
        /// </summary>
        public void OnMouseUp(object sender, MouseButtonEventArgs e)
        {
            _mouseDown = false;

            MoveMidtone = false;
            MoveWhite = false;
            MoveBlack = false;

            (sender as UIElement).ReleaseMouseCapture();

            var view = this.HistogramView.GetView() as HistogramView;
            double width = view.ActualWidth;
            this.SignalChange(width);
        }

        /// <summary>
        /// While the button is held, moves the handle within 25 px of the pointer, a wider margin
        /// than OnMouseDown uses, so a quick drag keeps the line. Each branch requires the other
        /// two Move flags to be clear. Once a handle is grabbed, the others cannot take over even
        /// when they come within range.
        /// </summary>
        public void OnMouseMove(object sender, MouseEventArgs e)
        {
            UIElement element = sender as UIElement;
            var view = this.HistogramView.GetView() as HistogramView;
            double width = view.ActualWidth;

            if (_mouseDown)
            {
                _mouseDownPosition = e.GetPosition(element);

                if (_mouseDownPosition.X < MidtoneLine[1].X + 25 && _mouseDownPosition.X > MidtoneLine[1].X - 25 && !MoveWhite && !MoveBlack)
                {
                    MoveMidtone = true;
                    // MoveMidtonePoint keeps the midtone between the black and white lines; the
                    // fraction is then recomputed from that clamped position.
                    MidtoneLine = this.MoveMidtonePoint(_mouseDownPosition, MidtoneLine);
                    _scaledMidtone = this.UpdateMidtoneValue();
                    NotifyOfPropertyChange(() => MidtoneLine);
                    MidtonePoint.Clear();
                    MidtonePoint.Add(new RectItem { Height = 10, Width = 10, X = MidtoneLine[1].X - 5, Y = MidtoneLine[1].Y - 5 });
                    // Assigning MidtoneValue runs its setter, which places the line again from the
                    // rounded value. So the midtone snaps to steps of 0.01, and SignalChange fires
                    // during the drag.
                    MidtoneValue = $"{Math.Round(_scaledMidtone, 2)}";
                    NotifyOfPropertyChange(() => MidtoneValue);
                }
                else if (_mouseDownPosition.X < WhiteLine[1].X + 25 && _mouseDownPosition.X > WhiteLine[1].X - 25 && !MoveMidtone && !MoveBlack)
                {
                    MoveWhite = true;
                    // MovePoint clamps the handle to 0..width of the rendered view.
                    WhiteLine = this.MovePoint(_mouseDownPosition, WhiteLine, width);
                    NotifyOfPropertyChange(() => WhiteLine);
                    WhitePoint.Clear();
                    WhitePoint.Add(new RectItem { Height = 10, Width = 10, X = WhiteLine[1].X - 5, Y = WhiteLine[1].Y - 5 });
                    // The WhiteValue setter converts the floored level back to pixels, so the line
                    // snaps to whole levels. For example, width 400 and x 101 give 255*101/400 =
                    // 64.39, floored to 64, and the line lands at 400*64/255 ≈ 100.39.
                    WhiteValue = $"{Math.Floor(ScaleX(WhiteLine[1].X, width))}";
                    NotifyOfPropertyChange(() => WhiteValue);
                    // Black or white moved, so the midtone is placed again to keep its fraction
                    // between the new ends.
                    this.MidtonePointMove(width);
                }
                else if (_mouseDownPosition.X < BlackLine[1].X + 25 && _mouseDownPosition.X > BlackLine[1].X - 25 && !MoveMidtone && !MoveWhite)
                {
                    MoveBlack = true;
                    BlackLine = this.MovePoint(_mouseDownPosition, BlackLine, width);
                    NotifyOfPropertyChange(() => BlackLine);
                    BlackPoint.Clear();
                    BlackPoint.Add(new RectItem { Height = 10, Width = 10, X = BlackLine[1].X - 5, Y = BlackLine[1].Y - 5 });
                    BlackValue = $"{Math.Floor(ScaleX(BlackLine[1].X, width))}";
                    NotifyOfPropertyChange(() => BlackValue);
                    this.MidtonePointMove(width);
                }
            }
        }

        /// <summary>
        /// Recomputes the midtone X from _scaledMidtone and the current black and white lines, as
        /// the inverse of UpdateMidtoneValue, then clamps only to 0..width, not between black and
        /// white. It leaves _scaledMidtone and MidtoneValue unchanged, so the fraction survives
        /// moves of the end lines.
        /// </summary>
        public void MidtonePointMove(double width)
        {
            var midleft = BlackLine[1].X + (WhiteLine[1].X - BlackLine[1].X) / 2;

            MidtoneLine = this.MovePoint(
                new Point(midleft - ((midleft - BlackLine[1].X) * _scaledMidtone), 0),
                MidtoneLine
                , width
            );
            NotifyOfPropertyChange(() => MidtoneLine);
            MidtonePoint.Clear();
            MidtonePoint.Add(new RectItem { Height = 10, Width = 10, X = MidtoneLine[1].X - 5, Y = MidtoneLine[1].Y - 5 });
        }

        /// <summary>
        /// Returns a new two-point line that keeps the first point and sets the second point's X to
        /// the requested X, clamped between the black and white handle positions. The else branch
        /// handles white lying left of black. Only the X of points is used, and line itself is not
        /// modified.
        /// </summary>
        public PointCollection MoveMidtonePoint(Point points, PointCollection line)
        {
            List<Point> newPointGroup = new List<Point>();
            newPointGroup.Add(new Point(line[0].X, line[0].Y));

            List<Point> newPointGroup2;
            if (BlackLine[1].X < WhiteLine[1].X)
            {
                if (points.X <= BlackLine[1].X)
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(BlackLine[1].X, line[1].Y));
                }
                else if (points.X >= WhiteLine[1].X)
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(WhiteLine[1].X, line[1].Y));
                }
                else
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(points.X, line[1].Y));
                }
            }
            else
            {
                if (points.X >= BlackLine[1].X)
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(BlackLine[1].X, line[1].Y));
                }
                else if (points.X <= WhiteLine[1].X)
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(WhiteLine[1].X, line[1].Y));
                }
                else
                {
                    newPointGroup2 = newPointGroup;
                    newPointGroup2.Add(new Point(points.X, line[1].Y));
                }
            }
            return new PointCollection(newPointGroup);
        }

        /// <summary>
        /// Same shape as MoveMidtonePoint but clamps X to 0..width; with width 400, an X of -12
        /// becomes 0 and 430 becomes 400.
        /// </summary>
        public PointCollection MovePoint(Point points, PointCollection line, double width)
        {
            List<Point> newPointGroup = new List<Point>();
            newPointGroup.Add(new Point(line[0].X, line[0].Y));

            if (points.X < 0) newPointGroup.Add(new Point(0, line[1].Y));
            else if (points.X > width) newPointGroup.Add(new Point(width, line[1].Y));
            else newPointGroup.Add(new Point(points.X, line[1].Y));

            return new PointCollection(newPointGroup);
        }

        /// <summary>
        /// Converts the midtone X into the -1..1 fraction. With black at 0 and white at 200 the
        /// centre is 100, so X 50 gives (100-50)/(100-0) = 0.5, X 0 gives 1 and X 200 gives -1.
        /// </summary>
        public double UpdateMidtoneValue()
        {
            var midleft = BlackLine[1].X + (WhiteLine[1].X - BlackLine[1].X) / 2;
            return (midleft - MidtoneLine[1].X) / (midleft - BlackLine[1].X);
        }

        /// <summary>
        /// Expands to centre - (centre - black) * value, the same mapping MidtonePointMove uses,
        /// but with no clamping; value 0.5 with black 0 and white 200 gives 50.
        /// </summary>
        private double ScaleMidtone(double value)
        {
            var midleft = BlackLine[1].X + (WhiteLine[1].X - BlackLine[1].X) / 2;
            return (-midleft * value) + (BlackLine[1].X * value) + midleft;
        }

        /// <summary>
        /// Publishes the black and white handle positions as 0..255 levels for the given pixel
        /// width, and the midtone rounded to two places. These properties are refreshed even while
        /// _isInitializing suppresses OnChanged.
        /// </summary>
        public void SignalChange(double width)
        {
            ScaledBlackPoints = this.ScaleX(BlackLine[1].X, width);
            ScaledWhitePoints = this.ScaleX(WhiteLine[1].X, width);
            ScaledMidtonePoints = Math.Round(_scaledMidtone, 2);

            if (!_isInitializing)
            {
                OnChanged?.Invoke();
            }
        }

        /// <summary>
        /// Set by GetAuto, Initialize and the IsCorrect setter around batches of updates. Each
        /// setter they trigger calls SignalChange, and this flag keeps those calls from raising
        /// OnChanged.
        /// </summary>
        private bool _isInitializing = false;

        /// <summary>
        /// Places black and white from levels measured on a scale of length and keeps the current
        /// midtone fraction. For example, blackValue 64 with length 256 and width 400 gives X 100.
        /// The flag is cleared in finally so an exception cannot leave events suppressed, and the
        /// SignalChange after it raises one OnChanged for the whole update.
        /// </summary>
        public void GetAuto(double blackValue, double whiteValue, int length)
        {
            _isInitializing = true;

            double width = 0;
            try
            {
                var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                if (widthRes is double w)
                {
                    width = w;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
            }

            Point blackLine = new Point((blackValue / length) * width, 0);
            Point whiteLine = new Point((whiteValue / length) * width, 0);

            try
            {
                BlackLine = this.MovePoint(blackLine, BlackLine, width);
                NotifyOfPropertyChange(() => BlackLine);
                BlackPoint.Clear();
                BlackPoint.Add(
                    new RectItem
                    {
                        Height = 10,
                        Width = 10,
                        X = BlackLine[1].X - 5,
                        Y = BlackLine[1].Y - 5
                    }
                );

                // The setter snaps the line to the floored level and calls SignalChange, which
                // stays silent here.
                BlackValue = $"{Math.Floor(this.ScaleX(BlackLine[1].X, width))}";
                NotifyOfPropertyChange(() => BlackValue);

                WhiteLine = this.MovePoint(whiteLine, WhiteLine, width);
                NotifyOfPropertyChange(() => WhiteLine);
                WhitePoint.Clear();
                WhitePoint.Add(
                    new RectItem
                    {
                        Height = 10,
                        Width = 10,
                        X = WhiteLine[1].X - 5,
                        Y = WhiteLine[1].Y - 5
                    }
                );

                WhiteValue = $"{Math.Floor(this.ScaleX(WhiteLine[1].X, width))}";
                NotifyOfPropertyChange(() => WhiteValue);

                this.MidtonePointMove(width);
            }
            finally
            {
                _isInitializing = false;
            }

            this.SignalChange(width);
        }

        /// <summary>
        /// Restores saved black, white and midtone values without raising OnChanged. Every
        /// SignalChange reached through the setters runs with _isInitializing set, and none is
        /// called at the end. The midtone is placed first, then black and white, with
        /// MidtonePointMove after each, so the stored fraction is applied to the final black and
        /// white positions.
        /// </summary>
        public void Initialize(double blackValue, double whiteValue, double midtoneValue, int length)
        {
            _isInitializing = true;

            double width = 0;
            try
            {
                var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                if (widthRes is double w)
                {
                    width = w;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
            }

            Point blackLine = new Point((blackValue / length) * width, 0);
            Point whiteLine = new Point((whiteValue / length) * width, 0);

            // The first midtone guess treats the whole width as the range: midtoneValue 0.5 with
            // width 400 gives 200 - 100 = 100. MoveMidtonePoint clamps it between the current
            // lines, and the later MidtonePointMove calls replace it.
            double getLine = ((width / 2) - (midtoneValue * (width / 2)));
            Point midLine = new Point(getLine, 0);

            MidtoneLine = this.MoveMidtonePoint(midLine, MidtoneLine);
            // The fraction comes straight from the argument, not from the clamped line. The
            // MidtoneValue setter below then clamps it to -1..1 and places the line again.
            _scaledMidtone = midtoneValue;
            NotifyOfPropertyChange(() => MidtoneLine);
            MidtonePoint.Clear();
            MidtonePoint.Add(new RectItem { Height = 10, Width = 10, X = MidtoneLine[1].X - 5, Y = MidtoneLine[1].Y - 5 });
            MidtoneValue = $"{Math.Round(_scaledMidtone, 2)}";
            NotifyOfPropertyChange(() => MidtoneValue);

            BlackLine = this.MovePoint(blackLine, BlackLine, width);
            NotifyOfPropertyChange(() => BlackLine);

            BlackPoint.Clear();
            BlackPoint.Add(new RectItem { Height = 10, Width = 10, X = BlackLine[1].X - 5, Y = BlackLine[1].Y - 5 });

            BlackValue = $"{Math.Floor(this.ScaleX(BlackLine[1].X, width))}";
            NotifyOfPropertyChange(() => BlackValue);

            this.MidtonePointMove(width);

            WhiteLine = this.MovePoint(whiteLine, WhiteLine, width);
            NotifyOfPropertyChange(() => WhiteLine);
            WhitePoint.Clear();
            WhitePoint.Add(new RectItem { Height = 10, Width = 10, X = WhiteLine[1].X - 5, Y = WhiteLine[1].Y - 5 });

            WhiteValue = $"{Math.Floor(this.ScaleX(WhiteLine[1].X, width))}";
            NotifyOfPropertyChange(() => WhiteValue);

            this.MidtonePointMove(width);

            _isInitializing = false;
        }

        #region UI Events

        /// <summary>
        /// Opens the PopupMenu context menu from the view's resources directly below the element
        /// that raised the event. It does nothing if the view is not attached or the resource is
        /// not a ContextMenu.
        /// </summary>
        public void OnPopup(object sender, RoutedEventArgs e)
        {
            var frameworkElement = this.GetView() as FrameworkElement;
            if (frameworkElement == null)
            {
                return;
            }

            var contextMenu = frameworkElement.FindResource("PopupMenu") as ContextMenu;

            if (contextMenu is not null)
            {
                contextMenu.PlacementTarget = sender as UIElement;
                contextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                contextMenu.IsOpen = true;
            }
        }

        /// <summary>
        /// Unlike the IsCorrect path, this does not set _isInitializing, so the setters run inside
        /// Reset can raise OnChanged.
        /// </summary>
        public void OnRestore() => this.Reset();

        /// <summary>
        /// Puts black at X 0, white at the full width and midtone at the centre. Each is a vertical
        /// line from the top (Y 0) to the bottom (Y height), and handles and text are then rebuilt.
        /// A missing size resource leaves width or height at 0.
        /// </summary>
        public void Reset()
        {
            // Get values
            double width = 0;
            double height = 0;

            try
            {
                var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                if (widthRes is double w)
                {
                    width = w;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
            }

            try
            {
                var heightRes = System.Windows.Application.Current.FindResource("HistogramInLevelsHeight");
                if (heightRes is double h)
                {
                    height = h;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex, "Cannot find resource HistogramInLevelsHeight");
            }

            // Reset
            var blackLine = new PointCollection();
            blackLine.Add(new Point(0, 0));
            blackLine.Add(new Point(0, height));
            BlackLine = blackLine;
            NotifyOfPropertyChange(() => BlackLine);

            var whiteLine = new PointCollection();
            whiteLine.Add(new Point(width, 0));
            whiteLine.Add(new Point(width, height));
            WhiteLine = whiteLine;
            NotifyOfPropertyChange(() => WhiteLine);

            var midtoneLine = new PointCollection();
            midtoneLine.Add(new Point(width / 2, 0));
            midtoneLine.Add(new Point(width / 2, height));
            MidtoneLine = midtoneLine;
            NotifyOfPropertyChange(() => MidtoneLine);

            // Reset Black Point
            BlackPoint.Clear();
            BlackPoint.Add(
                new RectItem
                {
                    Height = 10,
                    Width = 10,
                    X = BlackLine[1].X - 5,
                    Y = BlackLine[1].Y - 5
                }
            );

            // Reset White Point
            WhitePoint.Clear();
            WhitePoint.Add(
                new RectItem
                {
                    Height = 10,
                    Width = 10,
                    X = WhiteLine[1].X - 5,
                    Y = WhiteLine[1].Y - 5
                }
            );

            // Reset Midtone Point
            MidtonePoint.Clear();
            MidtonePoint.Add(
                new RectItem
                {
                    Height = 10,
                    Width = 10,
                    X = MidtoneLine[1].X - 5,
                    Y = MidtoneLine[1].Y - 5
                }
            );


            // Update text UI
            BlackValue = $"{Math.Floor(this.ScaleX(BlackLine[1].X, width))}";
            // Top values come from the first point, which the move and inject methods always copy
            // unchanged, so they are refreshed only here.
            BlackTopValue = $"{Math.Floor(this.ScaleX(BlackLine[0].X, width))}";
            NotifyOfPropertyChange(() => BlackValue);
            NotifyOfPropertyChange(() => BlackTopValue);
            WhiteValue = $"{Math.Floor(this.ScaleX(WhiteLine[1].X, width))}";
            WhiteTopValue = $"{Math.Floor(this.ScaleX(WhiteLine[0].X, width))}";
            NotifyOfPropertyChange(() => WhiteValue);
            NotifyOfPropertyChange(() => WhiteTopValue);

            // The fraction is cleared and MidtoneValue assigned last because the BlackValue and
            // WhiteValue setters above place the midtone using the old _scaledMidtone. This setter
            // then puts it back at the centre between black and white.
            _scaledMidtone = 0.0;
            MidtoneValue = $"{Math.Round(_scaledMidtone, 2)}";
            NotifyOfPropertyChange(() => MidtoneValue);
        }

        #endregion

        #region Scaling

        /// <summary>
        /// Maps pixel X to a 0..255 level, i.e. 255*x/width: width 400 and x 200 give 127.5. When
        /// width is positive, x 0 gives 255 divided by infinity, which is 0.
        /// </summary>
        private double ScaleX(double x, double width) => 255 / (width / x);
        /// <summary>
        /// Inverts Y so the top maps to 256 and the bottom to 0: height 200 and y 50 give 256 - 64
        /// = 192.
        /// </summary>
        private double ScaleY(double y, double height) => 256 - (256 / (height / y));
        /// <summary>
        /// Inverse of ScaleX: level 255 maps to the full width and 0 to 0.
        /// </summary>
        private double ScaleXLine(double v, double width) => width * v / 255;

        /// <summary>
        /// Builds a line with the first point kept and the second at the pixel X for a 0..255
        /// level. There is no clamping here; the BlackValue and WhiteValue setters clamp the level
        /// first.
        /// </summary>
        public PointCollection InjectPoint(double point, PointCollection line, double width)
        {
            var newPointGroup = new List<Point>();
            newPointGroup.Add(new Point(line[0].X, line[0].Y));

            double w = this.ScaleXLine(point, width);
            newPointGroup.Add(new Point(w, line[1].Y));
            return new PointCollection(newPointGroup);
        }

        /// <summary>
        /// Places the midtone from a -1..1 fraction via ScaleMidtone, relative to the current black
        /// and white lines, without clamping.
        /// </summary>
        public PointCollection InjectMidtonePoint(double point, PointCollection line, double width)
        {
            var newPointGroup = new List<Point>();
            newPointGroup.Add(new Point(line[0].X, line[0].Y));

            double mid = this.ScaleMidtone(point);
            newPointGroup.Add(new Point(mid, line[1].Y));
            return new PointCollection(newPointGroup);
        }

        #endregion

        #region Public Api

        /// <summary>
        /// On Enter, pushes the TextBox text to its bound source at once, so the level setters
        /// clamp and apply it without waiting for focus loss. It then clears keyboard focus and
        /// gives focus to the nearest focusable ancestor, starting at the logical parent and
        /// continuing up the visual tree.
        /// </summary>
        public void TextBoxEnterUpdate(ActionExecutionContext context)
        {
            // If user presses Enter in the field, update the TextBox's binding
            var keyArgs = context.EventArgs as KeyEventArgs;
            if (context.Source is not TextBox element)
            {
                return;
            }

            if (keyArgs.Key == Key.Enter)
            {
                DependencyProperty prop = Controls.TextBox.TextProperty;
                BindingExpression binding = BindingOperations.GetBindingExpression(element, prop);
                if (binding != null)
                {
                    binding.UpdateSource();

                    // UnFocus the TextBox
                    Keyboard.ClearFocus();
                }

                // Now move focus to the next UI element
                DependencyObject parent = element.Parent;
                while (parent != null)
                {
                    if (parent is UIElement elementToFocus && elementToFocus.Focusable)
                    {
                        elementToFocus.Focus();
                        break;
                    }

                    parent = VisualTreeHelper.GetParent(parent);
                }
            }
        }

        public void CheckText(object sender, EventArgs e)
        {
            if (e is TextCompositionEventArgs textExt)
            {
                // Marking the input handled blocks it, so any typed text holding a character other
                // than a digit is rejected.
                textExt.Handled = Regex.IsMatch(textExt.Text, "[^0-9]+");
            }
        }

        public void CheckText2(object sender, EventArgs e)
        {
            if (e is TextCompositionEventArgs textExt)
            {
                // Also lets '.' and '-' through, so signed decimals such as -0.25 can be typed.
                textExt.Handled = Regex.IsMatch(textExt.Text, "[^0-9.-]+");
            }
        }

        /// <summary>
        /// Clears the histogram owned by HistogramView; the level markers stay where they are.
        /// </summary>
        public void Clear() => this.HistogramView.Clear();

        #endregion

        #region Binding

        /// <summary>
        /// Text-bound level 0..255. Unparsable text becomes 0 and out-of-range values are clamped,
        /// with the stored text rewritten to match, so "300" is shown as "255". The clamped level
        /// then sets the line position, places the midtone again and calls SignalChange. So every
        /// assignment, including those from dragging and Reset, updates the graph and may raise
        /// OnChanged.
        /// </summary>
        public string BlackValue
        {
            get => _blackValue;
            set
            {
                // for textbox
                _blackValue = value;

                double valueOut = 0;
                if (!double.TryParse(_blackValue, out valueOut))
                {
                    valueOut = 0;
                    _blackValue = $"{valueOut}";
                }

                if (valueOut > 255)
                {
                    valueOut = 255;
                    _blackValue = $"{valueOut}";
                }

                if (valueOut < 0)
                {
                    valueOut = 0;
                    _blackValue = $"{valueOut}";
                }

                // for Graph
                double width = 0;
                try
                {
                    var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                    if (widthRes is double w)
                    {
                        width = w;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
                }

                BlackLine = this.InjectPoint(valueOut, BlackLine, width);
                NotifyOfPropertyChange(() => BlackLine);
                BlackPoint.Clear();
                BlackPoint.Add(new RectItem { Height = 10, Width = 10, X = BlackLine[1].X - 5, Y = BlackLine[1].Y - 5 });
                MidtonePointMove(width);
                this.SignalChange(width);

                this.NotifyOfPropertyChange(() => BlackValue);
            }
        }

        /// <summary>
        /// Works like BlackValue, except that unparsable text falls back to 255, the white end.
        /// </summary>
        public string WhiteValue
        {
            get => _whiteValue;
            set
            {
                // for textbox
                _whiteValue = value;

                double valueOut = 0;
                if (!double.TryParse(_whiteValue, out valueOut))
                {
                    valueOut = 255;
                    _whiteValue = $"{valueOut}";
                }

                if (valueOut > 255)
                {
                    valueOut = 255;
                    _whiteValue = $"{valueOut}";
                }

                if (valueOut < 0)
                {
                    valueOut = 0;
                    _whiteValue = $"{valueOut}";
                }

                // for Graph
                double width = 0;
                try
                {
                    var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                    if (widthRes is double w)
                    {
                        width = w;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
                }

                WhiteLine = this.InjectPoint(valueOut, WhiteLine, width);
                NotifyOfPropertyChange(() => WhiteLine);
                WhitePoint.Clear();
                WhitePoint.Add(new RectItem { Height = 10, Width = 10, X = WhiteLine[1].X - 5, Y = WhiteLine[1].Y - 5 });
                MidtonePointMove(width);
                this.SignalChange(width);

                this.NotifyOfPropertyChange(() => WhiteValue);
            }
        }

        /// <summary>
        /// Accepts a fraction in -1..1, falling back to 0 for unparsable text, and rewrites any
        /// value equal to 0, such as "0.00", as "0". The value becomes _scaledMidtone, and the line
        /// is placed relative to the current black and white lines, unclamped, before SignalChange.
        /// </summary>
        public string MidtoneValue
        {
            get => _midtoneValue;
            set
            {
                _midtoneValue = value;

                double valueOut = 0;
                if (!double.TryParse(_midtoneValue, out valueOut))
                {
                    valueOut = 0;
                    _midtoneValue = $"{valueOut}";
                }

                if (valueOut > 1)
                {
                    valueOut = 1;
                    _midtoneValue = $"{valueOut}";
                }

                if (valueOut < -1)
                {
                    valueOut = -1;
                    _midtoneValue = $"{valueOut}";
                }

                if (valueOut == 0)
                {
                    valueOut = 0;
                    _midtoneValue = $"{valueOut}";
                }

                _scaledMidtone = valueOut;

                // for Graph
                double width = 0;
                try
                {
                    var widthRes = System.Windows.Application.Current.FindResource("HistogramWidth");
                    if (widthRes is double w)
                    {
                        width = w;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex, "Cannot find resource HistogramWidth");
                }

                MidtoneLine = this.InjectMidtonePoint(valueOut, MidtoneLine, width);
                NotifyOfPropertyChange(() => MidtoneLine);
                MidtonePoint.Clear();
                MidtonePoint.Add(new RectItem { Height = 10, Width = 10, X = MidtoneLine[1].X - 5, Y = MidtoneLine[1].Y - 5 });
                this.SignalChange(width);

                this.NotifyOfPropertyChange(() => MidtoneValue);
            }
        }

        /// <summary>
        /// Set only by Reset, from the first point of each line.
        /// </summary>
        public string BlackTopValue { get; set; }
        public string WhiteTopValue { get; set; }

        /// <summary>
        /// Written by SignalChange. These auto-properties raise no change notification, so
        /// consumers read them in response to OnChanged.
        /// </summary>
        public double ScaledBlackPoints { get; set; }
        public double ScaledWhitePoints { get; set; }
        public double ScaledMidtonePoints { get; set; }

        /// <summary>
        /// Owns the histogram and its axis ticks. Its view's ActualWidth is the width used during
        /// mouse drags, while the other paths read the HistogramWidth resource.
        /// </summary>
        public HistogramViewModel HistogramView { get; private set; }

        /// <summary>
        /// Each line has two points: index 0 is the top end, set only by Reset, and index 1 carries
        /// the draggable handle. Every producer here returns a new PointCollection rather than
        /// editing the existing one.
        /// </summary>
        public PointCollection BlackLine
        {
            get => _black;
            set
            {
                _black = value;
                this.NotifyOfPropertyChange(() => BlackLine);
            }
        }

        /// <summary>
        /// This setter raises no notification, so each assignment is followed by
        /// NotifyOfPropertyChange.
        /// </summary>
        public PointCollection WhiteLine { get; private set; }

        public PointCollection MidtoneLine { get; private set; }

        /// <summary>
        /// Drag locks: OnMouseDown or the first matching OnMouseMove sets one, and OnMouseUp clears
        /// all three.
        /// </summary>
        public bool MoveMidtone { get; private set; }
        public bool MoveWhite { get; private set; }
        public bool MoveBlack { get; private set; }

        // Is Correct

        private bool _isCorrect = true;

        /// <summary>
        /// Set returns true only when the value actually changes. A change restores default levels
        /// with _isInitializing set, so the setters run inside Reset do not raise OnChanged.
        /// </summary>
        public bool IsCorrect
        {
            get => _isCorrect;
            set
            {
                if (this.Set(ref _isCorrect, value))
                {
                    // Reset "Levels" functions values
                    _isInitializing = true;
                    this.Reset();
                    _isInitializing = false;
                }
            }
        }

        #endregion
    }
}
