/*
 * Draws a horizontal track with event markers and a movable thumb that selects a normalized range
 * from 0 to 1, and lets the mouse, the wheel and callers change that range. A press decides the
 * operation from where it lands relative to the thumb edges. Later moves either drag one edge,
 * pan, or zoom with vertical motion, all by editing the pixel rectangle _thumbRect.
 * UpdateThumbProportionsFromRect turns that rectangle into the fractions _thumbPos1 and
 * _thumbPos2, and SetThumbProportionalPositions turns fractions back into the rectangle. After a
 * change, the fractions are written to the ThumbPosStart and ThumbPosStop dependency properties so
 * bindings follow, and ZoomScrollStateChanged and UserInteracted report the new state. A double
 * click toggles between the full range and the range saved before it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Collections.Specialized;

namespace InSight.UiCustomControls
{
   public class TimeLineZoomScroller : FrameworkElement
   {
      /// <summary>
      /// Registered under the name ThumbPosStart; holds the start fraction, and OnThumbPosChanged
      /// rebuilds the thumb rectangle when it changes from outside.
      /// </summary>
      public static readonly DependencyProperty ThumbPos1Property = DependencyProperty.Register("ThumbPosStart", typeof(double), typeof(TimeLineZoomScroller),
         new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender, OnThumbPosChanged));

      public static readonly DependencyProperty ThumbPos2Property = DependencyProperty.Register("ThumbPosStop", typeof(double), typeof(TimeLineZoomScroller),
         new FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender, OnThumbPosChanged));
      /// <summary>
      /// Integer values that are only stored and rendered on change; the control does not compute
      /// them from the thumb.
      /// </summary>
      public static readonly DependencyProperty ThumbTimeUpperProperty = DependencyProperty.Register("ThumbTimeUpper", typeof(int), typeof(TimeLineZoomScroller),
         new FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender));

      public static readonly DependencyProperty ThumbTimeLowerProperty = DependencyProperty.Register("ThumbTimeLower", typeof(int), typeof(TimeLineZoomScroller),
        new FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender));

      /// <summary>
      /// Mirrors the stop fraction, because the ThumbPosStop setter copies _thumbPos2 into it on
      /// each write.
      /// </summary>
      public static readonly DependencyProperty ThumbTimeUpperProportionProperty = DependencyProperty.Register("ThumbTimeUpperProportion", typeof(double), typeof(TimeLineZoomScroller),
        new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

      public static readonly DependencyProperty ThumbTimeLowerProportionProperty = DependencyProperty.Register("ThumbTimeLowerProportion", typeof(double), typeof(TimeLineZoomScroller),
        new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender));

    /// <summary>
    /// Each control gets its own collection in the constructor, so adding items to one control's
    /// collection does not affect any other.
    /// </summary>
    public static readonly DependencyProperty EventsProperty = DependencyProperty.Register("NormalizedEvents", typeof(ObservableCollection<Tuple<double, bool>>), typeof(TimeLineZoomScroller),
      new FrameworkPropertyMetadata(new ObservableCollection<Tuple<double, bool>>(), FrameworkPropertyMetadataOptions.AffectsRender, OnEventsChanged));

        /// <summary>
        /// Replaced with a fresh Guid on every mouse press, whether single or multiple click.
        /// </summary>
        Guid _lastGuid = Guid.Empty;

      /// <summary>
      /// Static, so every instance shares these objects. Each instance's Loaded handler rebuilds
      /// them, and the enter and leave handlers swap _thumbPenBorderOuter for all instances at
      /// once.
      /// </summary>
      private static Pen _thumbPenPrevThumb;
      private static Pen _thumbPenActive;
      private static Pen _thumbPenBorderOuter;
      private static Pen _thumbTrackPen;
      private static LinearGradientBrush _lgBrushThumb;
      private static LinearGradientBrush _lgBrushThumbPressed;
      private static LinearGradientBrush _lgBrushTrack;
      private static Brush _eventExcludedBrush;
      private static Brush _eventIncludedBrush;
      /// <summary>
      /// Edge hit zone in pixels on each side of a thumb edge; with both at 3, a thumb left edge at
      /// 100 is grabbed anywhere from 97 to 103.
      /// </summary>
      private const int kThumbEdgeHotOuter = 3;
      private const int kThumbEdgeHotInner = 3;

      Color _clrThumbGradientLight = Color.FromArgb(0x14, 0xFF, 0xFF, 0xFF);
      Color _clrThumbGradientDark = Color.FromArgb(0x14, 0xC8, 0xC8, 0xC8);
      Color _clrThumbTrackBorder = Color.FromRgb(0x64, 0x64, 0x64);
      Color _clrThumbTrackGradientDark = Colors.Black;
      Color _clrThumbTrackGradientLight = Color.FromRgb(0x28, 0x28, 0x28);

      /// <summary>
      /// Smallest thumb width in pixels that drags, zooms and SetThumbProportionalPositions allow.
      /// </summary>
      int _minThumbSize = 16;
      /// <summary>
      /// Start and stop as fractions of ActualWidth; _thumbSize is their difference. They start as
      /// the full range 0 to 1.
      /// </summary>
      double _thumbPos1;
      double _thumbPos2 = 1.0;
      double _thumbSize = 0.1f;
      /// <summary>
      /// Range saved when a double click zooms out, and restored by the next double click; it
      /// starts as the full range.
      /// </summary>
      double _thumbPos1Prev;
      double _thumbPos2Prev = 1.0;
      /// <summary>
      /// Span used to place event markers: the control width minus 2 minus two marker widths. At a
      /// width of 400 it is 400 - 2 - 5 = 393.
      /// </summary>
      double _innerTrackWidth;
      double _eventWidth = 2.5;
      const int kInnerTrackOffset = 2;
      Rect _ctrlRect;
      Rect _thumbRect;
      /// <summary>
      /// Thumb rectangle captured at mouse down, drawn as a faint outline while the button is held.
      /// </summary>
      Rect _thumbRectPrev;
      /// <summary>
      /// Per-move deltas computed as previous minus current, so a move of 5 px to the right gives
      /// _dX = -5 and a move upward gives a positive _dY.
      /// </summary>
      double _dY;
      double _dX;
      double _dXt;
      double _dYt;

      double _avgX;
      double _avgY;
      /// <summary>
      /// Distance from the thumb's left edge to the press point; Automate subtracts it to place the
      /// thumb relative to the grab point.
      /// </summary>
      double _mouseOffsetX;

      Point _mouseCurrPos;
      Point _mousePosOnMouseDown;
      Point _mousePosOnCursorHide;

      /// <summary>
      /// Wheel step as a fraction of the full range, applied to each edge.
      /// </summary>
      const double kMouseWheelDeltaResolution = 0.01;
      /// <summary>
      /// Number of recent mouse positions averaged to decide between panning and zooming.
      /// </summary>
      const int kMousePathHistoryMax = 8;
      /// <summary>
      /// Extra fraction added past the clicked point when ShiftThumb moves the thumb beside a
      /// click.
      /// </summary>
      const double kShiftMakeup = 0.02;
      Queue<Point> _mousePath = new Queue<Point>();

      /// <summary>
      /// Set by a drag step that altered the rectangle, so OnMouseMove redraws and reports only
      /// after a real change.
      /// </summary>
      bool _thumbStateChanged = false;
      bool _mouseDown = false;
      bool _isCursorVisible = true;
      /// <summary>
      /// Running sum of the vertical deltas while the button is held.
      /// </summary>
      double mouseYPosAccumulator = 0.0;
      /// <summary>
      /// Margin kept between the thumb and the control edges; at 0 the thumb may touch both edges.
      /// </summary>
      const int kThumbCosmeticEdgeWidth = 0;

      /// <summary>
      /// Chosen once per press by DoMouseSingleClickLogic and used by every following move until
      /// the next press.
      /// </summary>
      enum MouseOperation { ScrollOrZoom, ChangeLeft, ChangeRight, ShiftRange }
      MouseOperation _currOperation = MouseOperation.ScrollOrZoom;
      public enum ScrollDirection { None, Up, Down, Left, Right }
      ZoomDirection _zoomDirection = ZoomDirection.None;
      public enum ZoomDirection { None, In, Out }
      ScrollDirection _scrollDirection = ScrollDirection.None;
      public delegate void ZoomScrollEventHandler(object sender, ZoomScrollEventArgs zse);
      /// <summary>
      /// Payload of ZoomScrollStateChanged; range carries _thumbSize, the stop fraction minus the
      /// start fraction.
      /// </summary>
      public class ZoomScrollEventArgs : EventArgs
      {
          public double startPos;
          public double stopPos;
          public double range;
          public ZoomDirection zoomDirection;
          public ScrollDirection scrollDirection;


          public ZoomScrollEventArgs(double startPos, double endPos, double range, ZoomDirection zoomDir, ScrollDirection scrollDir)
          {
              this.startPos = startPos;
              this.stopPos = endPos;
              this.range = range;
              this.zoomDirection = zoomDir;
              this.scrollDirection = scrollDir;
          }
      }

      /// <summary>
      /// Win32 call that moves the pointer to screen coordinates; used to hold the pointer at the
      /// press height during edge drags and on release.
      /// </summary>
      [DllImport("user32.dll")]
      static extern bool SetCursorPos(int X, int Y);

      /// <summary>
      /// Points the default style key at this type so that theme styles keyed on it apply. The pens
      /// stay null until a Loaded handler builds them.
      /// </summary>
      static TimeLineZoomScroller() 
      {
         DefaultStyleKeyProperty.OverrideMetadata(typeof(TimeLineZoomScroller), new FrameworkPropertyMetadata(typeof(TimeLineZoomScroller)));
         _thumbPenPrevThumb = null;
         _thumbPenActive = null;
         _thumbPenBorderOuter = null;
         _thumbTrackPen = null;
      }

      /// <summary>
      /// SetCurrentValue gives the instance its own collection without creating a local value, so a
      /// binding or a value set later still takes over.
      /// </summary>
      public TimeLineZoomScroller ()
      {
         this.SnapsToDevicePixels = true;
         SetCurrentValue(EventsProperty, new ObservableCollection<Tuple<double, bool>>());
         Loaded += new RoutedEventHandler(Surface_Loaded);
      }

      public double ThumbPosStart
      {
         get { return (double)GetValue(ThumbPos1Property); }
         // The CLR setter also mirrors the value into _thumbPos1 and ThumbTimeLowerProportion. A
         // binding or style that writes the dependency property directly reaches them through
         // OnThumbPosChanged.
         set
         {
            SetValue(ThumbPos1Property, value);
            double curreVal = (double)GetValue(ThumbPos1Property);
            if (_thumbPos1 != curreVal)
               _thumbPos1 = curreVal;
            this.ThumbTimeLowerProportion = _thumbPos1;
            InvalidateVisual();
         }
      }

      /// <summary>
      /// The setter mirrors the value into _thumbPos2 and ThumbTimeUpperProportion, the same way
      /// the start setter does for the start.
      /// </summary>
      public double ThumbPosStop
      {
         get { return (double)GetValue(ThumbPos2Property); }
         set
         {
            SetValue(ThumbPos2Property, value);
            double curreVal = (double)GetValue(ThumbPos2Property);
            if (_thumbPos2 != curreVal)
               _thumbPos2 = curreVal;
            this.ThumbTimeUpperProportion = _thumbPos2;
            InvalidateVisual();
         }
      }

      public int ThumbTimeUpper
      {
         get { return (int)GetValue(ThumbTimeUpperProperty); }
         set { SetValue(ThumbTimeUpperProperty, value); }
      }

      public int ThumbTimeLower
      {
         get { return (int)GetValue(ThumbTimeLowerProperty); }
         set { SetValue(ThumbTimeLowerProperty, value); }
      }

      public double ThumbTimeUpperProportion
      {
         get { return (double)GetValue(ThumbTimeUpperProportionProperty); }
         set { SetValue(ThumbTimeUpperProportionProperty, value); }
      }

      public double ThumbTimeLowerProportion
      {
         get { return (double)GetValue(ThumbTimeLowerProportionProperty); }
         set { SetValue(ThumbTimeLowerProportionProperty, value); }
      }

    /// <summary>
    /// Item1 is the marker position as a fraction of the inner track, and Item2 selects the
    /// included brush when true or the excluded brush when false.
    /// </summary>
    public ObservableCollection<Tuple<double, bool>> NormalizedEvents
    {
      get { return (ObservableCollection<Tuple<double, bool>>)GetValue(EventsProperty); }
      set
      {
        SetValue(EventsProperty, value);
        InvalidateVisual();
      }
    }

    /// <summary>
    /// Moves the CollectionChanged subscription from the old collection to the new one, so adding
    /// or removing items redraws this control. If the old subscription stayed, the old collection
    /// would keep redrawing it and keep it referenced.
    /// </summary>
    private static void OnEventsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
      {
         TimeLineZoomScroller sender = (TimeLineZoomScroller)d;

         if (e.OldValue is ObservableCollection<Tuple<double, bool>> oldCollection)
            oldCollection.CollectionChanged -= sender.OnEventsCollectionChanged;

         if (e.NewValue is ObservableCollection<Tuple<double, bool>> newCollection)
            newCollection.CollectionChanged += sender.OnEventsCollectionChanged;

         sender.InvalidateVisual();
      }

    private void OnEventsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
      {
         Debug.WriteLine($"Events collection changed: {e.Action}");
         InvalidateVisual();
      }

      /// <summary>
      /// Runs inside SetValue before a setter copies the value into the field. If the field
      /// differs, the change came from outside or from a caller, and the rectangle is rebuilt from
      /// both properties. Drag code updates the field first, so this callback skips and the
      /// unrounded drag rectangle is kept. The property writes nested inside the rebuild carry the
      /// same values, so they raise no further callback.
      /// </summary>
      private static void OnThumbPosChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
      {
         TimeLineZoomScroller s = (TimeLineZoomScroller)d;
         double field = e.Property == ThumbPos1Property ? s._thumbPos1 : s._thumbPos2;
         if (field != (double)e.NewValue)
            s.SetThumbProportionalPositions(s.ThumbPosStart, s.ThumbPosStop);
      }

      /// <summary>
      /// Unsubscribes at once so the resources are built once per instance. Freezing makes the pens
      /// and brushes immutable, which lets WPF render them without tracking changes.
      /// </summary>
      private void Surface_Loaded(object sender, RoutedEventArgs e)
      {
         Loaded -= Surface_Loaded;

         _thumbPenPrevThumb = new Pen(Brushes.Silver, 0.5);
         _thumbPenActive = new Pen(Brushes.Orange, 1.5);
         _thumbPenBorderOuter = new Pen(Brushes.LightGray, 0.5);
         _thumbTrackPen = new Pen(new SolidColorBrush(_clrThumbTrackBorder), 1);
         _lgBrushTrack = new LinearGradientBrush(_clrThumbTrackGradientDark, _clrThumbTrackGradientLight, 90);
         _lgBrushThumbPressed = new LinearGradientBrush(_clrThumbGradientDark, _clrThumbGradientLight, 90);
         _lgBrushThumb = new LinearGradientBrush(_clrThumbGradientLight, _clrThumbGradientDark, 90);
         _eventExcludedBrush = new SolidColorBrush(Colors.DarkSlateGray);
         _eventIncludedBrush = new SolidColorBrush(Colors.Green);

         _thumbPenPrevThumb.Freeze();
         _thumbPenActive.Freeze();
         _thumbPenBorderOuter.Freeze();
         _thumbTrackPen.Freeze();
         _lgBrushTrack.Freeze();
         _lgBrushThumbPressed.Freeze();
         _lgBrushThumb.Freeze();
         _eventExcludedBrush.Freeze();
         _eventIncludedBrush.Freeze();


         // Lays out the thumb with the real size, now that ActualWidth and ActualHeight are known.
         ResizeControl();
      }

      protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
      {
         base.OnRenderSizeChanged(sizeInfo);
         ResizeControl();
      }

      /// <summary>
      /// Recomputes the marker span and the thumb rectangle from the current fractions. It runs on
      /// load, on every size change, and from Draw when the thumb has no height.
      /// </summary>
      private void ResizeControl()
      {
         _ctrlRect = _ctrlRect = new Rect(0, 0, ActualWidth, ActualHeight);
         if (_ctrlRect.IsEmpty)
            return;
     
         _innerTrackWidth = _ctrlRect.Width - kInnerTrackOffset - (_eventWidth * 2);
         // Rebuilds the rectangle with rounding and the minimum width; the next two lines then
         // replace X and Width with unrounded products of the same fractions.
         SetThumbProportionalPositions(ThumbPosStart, ThumbPosStop);

         _thumbRect.X = ActualWidth * _thumbPos1;
         _thumbRect.Width = ActualWidth * _thumbSize;
         // The thumb starts 2 px from the top. Height is set only when the control is taller than
         // 4 px, so a height of 30 gives 27.
         _thumbRect.Y = kInnerTrackOffset;
         if (ActualHeight > kInnerTrackOffset * 2)
            _thumbRect.Height = ActualHeight - (kInnerTrackOffset + 1);

         InvalidateVisual();
      }

      public event ZoomScrollEventHandler ZoomScrollStateChanged;

      /// <summary>
      /// In this class it is raised after drag steps and by Automate; wheel changes report only
      /// through UserInteracted.
      /// </summary>
      public void FireZoomScrollChanged()
      {
         ZoomScrollEventArgs zse = new ZoomScrollEventArgs(_thumbPos1, _thumbPos2, _thumbSize, _zoomDirection, _scrollDirection);
         if (ZoomScrollStateChanged != null)
            ZoomScrollStateChanged(this, zse);
      }

      // Mouse Input  -------------------------------------------------------------

        public event EventHandler<ZoomScrollStatusEventArgs> UserInteracted;

        /// <summary>
        /// Records the press point, the offset into the thumb and a snapshot of the rectangle for
        /// the drag outline. Only the left button sets _mouseDown, so only a left drag moves the
        /// thumb.
        /// </summary>
        protected override void OnMouseDown(MouseButtonEventArgs e)
      {
         base.OnMouseDown(e);

         _mousePosOnMouseDown = Mouse.GetPosition(this);
         _mouseCurrPos = _mousePosOnMouseDown;
         _mouseOffsetX = _mouseCurrPos.X - _thumbRect.X;
         _thumbRectPrev = _thumbRect;
         if (e.ChangedButton == MouseButton.Left)
            _mouseDown = true;

         // The first click of a double click also takes this branch, so the double click below
         // acts on the operation that this click already chose.
         if (e.ClickCount == 1)
         {
            Guid guid = Guid.NewGuid();
                    _lastGuid = guid;

                    bool ctrl, shift;
                    if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl)) ctrl = true;
                    else ctrl = false;
                    if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift)) shift = true;
                    else shift = false;

                    DoMouseSingleClickLogic();

                    var lastClickTask = Task.Run(async () => {
                        await Task.Delay(System.Windows.Forms.SystemInformation.DoubleClickTime);
                    });

                    e.Handled = true;
                    return;
         }
         else {
            _lastGuid = Guid.NewGuid();
         }

        // Double click: a narrowed range is saved and the full range is shown. Otherwise the saved
        // range comes back. For example, 0.2–0.5 becomes 0–1, and the next double click returns to
        // 0.2–0.5.
        if (IsZoomed()) {   // zoom out
            _thumbPos1Prev = _thumbPos1;
            _thumbPos2Prev = _thumbPos2;
            SetThumbProportionalPositions(0, 1);
        }
        else {              // zoom in to survailence time
            _thumbPos1 = _thumbPos1Prev;
            _thumbPos2 = _thumbPos2Prev;
            SetThumbProportionalPositions(_thumbPos1, _thumbPos2);
        }
    }

      /// <summary>
      /// Tests run in order, left edge first. With a thumb from 100 to 200: x from 97 to 103 drags
      /// the left edge, 197 to 203 drags the right edge, 104 to 196 pans or zooms, and a point such
      /// as 50 or 250 jumps the thumb there.
      /// </summary>
      private void DoMouseSingleClickLogic()
      {

         if (_mouseCurrPos.X <= _thumbRect.Left + kThumbEdgeHotOuter && _mouseCurrPos.X >= _thumbRect.Left - kThumbEdgeHotInner)
            _currOperation = MouseOperation.ChangeLeft;
         else if (_mouseCurrPos.X <= _thumbRect.Right + kThumbEdgeHotOuter && _mouseCurrPos.X >= _thumbRect.Right - kThumbEdgeHotInner)
            _currOperation = MouseOperation.ChangeRight;
         else if (_mouseCurrPos.X > _thumbRect.Left + kThumbEdgeHotOuter && _mouseCurrPos.X < _thumbRect.Right - kThumbEdgeHotInner)
            _currOperation = MouseOperation.ScrollOrZoom;
         else
         {
            _currOperation = MouseOperation.ShiftRange;
            ShiftThumb();
         }
         // Writes the fractions that ShiftThumb may have changed, so bindings see them; the fields
         // already match, so OnThumbPosChanged does not rebuild.
         ThumbPosStart = _thumbPos1;
         ThumbPosStop = _thumbPos2;
         UpdateInteractionStatus();
      }

      protected override void OnMouseMove(MouseEventArgs e)
      {
         base.OnMouseMove(e);
         Point curr = Mouse.GetPosition(this);

         if (_mouseDown)
         {
            // Captures the mouse so moves keep arriving when the pointer leaves the control during
            // a drag.
            base.CaptureMouse();
            _dY = _mouseCurrPos.Y - curr.Y;
            _dX = _mouseCurrPos.X - curr.X;
            mouseYPosAccumulator += _dY;
            // No movement means nothing to apply; the stored previous position stays as it is.
            if (_dX == 0 && _dY == 0)
               return;

            switch (_currOperation) {
                case MouseOperation.ChangeLeft:
                    // The right edge is kept, so only the left edge moves.
                    double save_right = _thumbRect.Right;
                    // If the new left edge would reach the control's left edge plus 1 px, it is
                    // clamped to 0 and the width becomes the old right edge. With the left edge at
                    // 3 and _dX = 5, 3 - 5 = -2 ≤ 1, so X = 0.
                    if (_thumbRect.Left - _dX <= _ctrlRect.Left + kThumbCosmeticEdgeWidth + (kInnerTrackOffset / 2)) {   // handle losing the left part of the thumb during rapid mouse movement
                        _thumbRect.X = _ctrlRect.Left + kThumbCosmeticEdgeWidth;
                        _thumbRect.Width = save_right;
                        _zoomDirection = GetZoomDirection(_dX);
                        _scrollDirection = ScrollDirection.None;
                        _thumbStateChanged = true;
                    }
                    else {
                        _thumbRect.X -= _dX;
                        double tempWidth = _thumbRect.X > 0 ? save_right - _thumbRect.X : _thumbRect.Width;
                        _thumbRect.Width = tempWidth > _minThumbSize ? tempWidth : _minThumbSize;
                        ThumbRectBoundaryCheck();
                        Cursor = Cursors.ScrollWE;
                        _zoomDirection = GetZoomDirection(_dX);
                        _scrollDirection = ScrollDirection.None;
                        _thumbStateChanged = true;
                     }
                     break;
                // If the new right edge would pass the control's right edge, the width is cut so
                // the right edge sits on it. At a width of 400 with X = 300, the right edge lands
                // at 400 and the width becomes 100.
                case MouseOperation.ChangeRight:
                    if (_thumbRect.Right - _dX > _ctrlRect.Right - kThumbCosmeticEdgeWidth) {         // trying to move outside border
                        _thumbRect.Width = _ctrlRect.Right - kThumbCosmeticEdgeWidth - _thumbRect.X;
                        _zoomDirection = GetZoomDirection(_dX);
                        _scrollDirection = ScrollDirection.None;
                        _thumbStateChanged = true;
                    }
                    else {
                        _thumbRect.Width -= (_dX);
                        ThumbRectBoundaryCheck();
                        Cursor = Cursors.ScrollWE;
                        _zoomDirection = GetZoomDirection(_dX);
                        _scrollDirection = ScrollDirection.None;
                        _thumbStateChanged = true;
                    }
                    break;
                case MouseOperation.ScrollOrZoom:
                    Cursor = Cursors.SizeAll;
                    // The dominant axis comes from the gap between the current point and the
                    // average of up to 8 earlier points, so one jittery step does not flip between
                    // panning and zooming. The path is not cleared between drags. An average of
                    // (100,50) with the pointer at (110,52) gives -10 and -2, which pans. Equal
                    // magnitudes do neither.
                    GetAverageMousePath(out _avgX, out _avgY);
                    _dXt = (int)(_avgX - curr.X);
                    _dYt = (int)(_avgY - curr.Y);
                    if (Math.Abs(_dXt) > Math.Abs(_dYt)) {   // horizontal vector ... move
                        _scrollDirection = GetScrollDirection(_dX);
                        _zoomDirection = ZoomDirection.None;
                        // Panning follows the pointer: a move of 5 px to the right gives _dX = -5,
                        // so X grows by 5.
                        _thumbRect.X -= _dX;
                        ThumbRectBoundaryCheck();
                        _thumbStateChanged = true;
                    }
                    else if (Math.Abs(_dXt) < Math.Abs(_dYt)) { // vertical vector ... zoom
                        // Moving up (_dY > 0) zooms in, which stops once the thumb is at its
                        // minimum width.
                        if (_thumbRect.Width <= _minThumbSize && _dY > 0)
                            break; // no zoom-in
                        // The cursor is hidden while zooming and shown again on mouse up.
                        if (_isCursorVisible) {
                            Mouse.OverrideCursor = Cursors.None;
                            _isCursorVisible = false;
                            _mousePosOnCursorHide = curr;
                        }
                        // Skips a step that would shrink the width below zero; with a width of 20,
                        // _dY = 12 would take away 24.
                        if ((_dY * 2) > _thumbRect.Width)
                            break;  // no zoom-out
                        // Both edges move inward by _dY, so the center stays put. Moving up 5 px
                        // adds 5 to X and takes 10 from the width; moving down widens the thumb.
                        _thumbRect.X += _dY;
                        _thumbRect.Width -= (_dY * 2);
                        ThumbRectBoundaryCheck();
                        // The reported direction here comes from _dX, the horizontal delta of this
                        // step.
                        _zoomDirection = GetZoomDirection(_dX);
                        _scrollDirection = ScrollDirection.None;
                        _thumbStateChanged = true;
                    }
                    UpdateMousePath(curr);
                    break;
            }
            _mouseCurrPos = curr;
            // Every move rederives the fractions from the rectangle. After a horizontal resize,
            // ResizeControl rebuilds the rectangle from these fractions.
            UpdateThumbProportionsFromRect();
            if (_thumbStateChanged)
            {
               _thumbStateChanged = false;
               this.InvalidateVisual();
               FireZoomScrollChanged();
               UpdateInteractionStatus();
               // The fields are updated before these writes, so OnThumbPosChanged sees no
               // difference and keeps the dragged rectangle.
               this.ThumbPosStart = this._thumbPos1;
               this.ThumbPosStop = this._thumbPos2;
            }

            // During edge drags, the pointer is moved back to the press height at its current X.
            if (_currOperation == MouseOperation.ChangeLeft || _currOperation == MouseOperation.ChangeRight)
            {
               Point position = new Point(curr.X, _mousePosOnMouseDown.Y);
               var screenPoint = PointToScreen(position);
               SetCursorPos((int)screenPoint.X, (int)screenPoint.Y);
            }
         }
         else
         {
            // Without a press, only the cursor shape changes, using the same hot zones as
            // DoMouseSingleClickLogic.
            if ((curr.X >= _thumbRect.Left - kThumbEdgeHotOuter && curr.X <= _thumbRect.Left + kThumbEdgeHotInner) || (curr.X >= _thumbRect.Right - kThumbEdgeHotInner && curr.X <= _thumbRect.Right + kThumbEdgeHotOuter))
               Cursor = Cursors.ScrollWE;
            else if (curr.X > _thumbRect.Left + kThumbEdgeHotOuter && curr.X < _thumbRect.Right - kThumbEdgeHotInner)
               Cursor = Cursors.SizeAll;
            else
               Cursor = Cursors.Arrow;
         }
         e.Handled = true;
      }

      private void UpdateInteractionStatus()
      {
         // The operation and directions are passed as enum names, along with the current
         // fractions.
         UserInteracted?.Invoke(this, new ZoomScrollStatusEventArgs(
                                          _currOperation.ToString(),
                                          _zoomDirection.ToString(),
                                          _scrollDirection.ToString(),
                                          _thumbPos1,
                                          _thumbPos2));
      }


      protected override void OnMouseUp(MouseButtonEventArgs e)
      {
         base.OnMouseUp(e);

         // Puts the pointer back at the press height, so after a zoom with the cursor hidden it
         // reappears where the press row was.
         var position = new Point(_mouseCurrPos.X, _mousePosOnMouseDown.Y);
         var screenPoint = PointToScreen(position);
         SetCursorPos((int)screenPoint.X, (int)screenPoint.Y);
         if (!_isCursorVisible) {
            Mouse.OverrideCursor = null;
            _isCursorVisible = true;
         }

         // Only the left button releases capture and ends the drag; other buttons only restore the
         // cursor.
         if (e.ChangedButton == MouseButton.Left)
         {
            ReleaseMouseCapture();
            _mouseDown = false;
            this._mouseOffsetX = 0;
            Cursor = Cursors.Arrow;
            InvalidateVisual();
         }
      }

      protected override void OnMouseWheel(MouseWheelEventArgs e)
      {
         base.OnMouseWheel(e);

         // Wheel up widens each edge by 0.01 up to the limits, so 0.2–0.5 becomes 0.19–0.51. A
         // stop above 0.99 snaps to 1.
         if (e.Delta > 0)
         {
            _thumbPos1 = (_thumbPos1 > kMouseWheelDeltaResolution) ? _thumbPos1 - kMouseWheelDeltaResolution : 0;
            _thumbPos2 = (_thumbPos2 < 0.99) ? _thumbPos2 + kMouseWheelDeltaResolution : 1;
         }
         else
         {
            // Wheel down narrows each edge by 0.01 only while the start stays below the stop.
            // 0.2–0.5 becomes 0.21–0.49, and 0.30–0.31 stays as it is.
            _thumbPos1 = (_thumbPos1 + kMouseWheelDeltaResolution < _thumbPos2 - kMouseWheelDeltaResolution) ? _thumbPos1 + kMouseWheelDeltaResolution : _thumbPos1;
            _thumbPos2 = (_thumbPos2 > _thumbPos1 + kMouseWheelDeltaResolution) ? _thumbPos2 - kMouseWheelDeltaResolution : _thumbPos2;
         }
         SetThumbProportionalPositions(_thumbPos1, _thumbPos2);
         // A positive wheel delta reports zoom In, a negative one Out.
         _zoomDirection = GetZoomDirection(e.Delta);
         _scrollDirection = ScrollDirection.None;
         UpdateInteractionStatus();
      }


      protected override void OnMouseEnter(MouseEventArgs e)
      {
         base.OnMouseEnter(e);
         // Replaces the shared static pen, so the brighter border shows on every instance until a
         // leave swaps it back.
         _thumbPenBorderOuter = new Pen(Brushes.WhiteSmoke, 1.0);
         _thumbPenBorderOuter.Freeze();
         InvalidateVisual();
      }

      protected override void OnMouseLeave(MouseEventArgs e)
      {
         base.OnMouseLeave(e);
         _thumbPenBorderOuter = new Pen(Brushes.LightGray, 1.0);
         _thumbPenBorderOuter.Freeze();
         InvalidateVisual();
      }

      /// <summary>
      /// Applies one drag step from code, using the operation chosen by the last press. For the
      /// left edge, x is an absolute position less the grab offset. For the right edge, x is
      /// subtracted from the width. For pan or zoom, the larger of x and y wins. ShiftRange has no
      /// case, so only the reporting runs.
      /// </summary>
      public void Automate(int x, int y)
      {
         switch (_currOperation)
         {
            case MouseOperation.ChangeLeft:
               double saveRight = _thumbRect.Right;
               _thumbRect.X = x - _mouseOffsetX;
               _thumbRect.Width = saveRight - _thumbRect.X;
               ThumbRectBoundaryCheck();
               Cursor = Cursors.ScrollWE;
               break;
            case MouseOperation.ChangeRight:
               _thumbRect.Width -= (x);
               ThumbRectBoundaryCheck();
               Cursor = Cursors.ScrollWE;
               break;
            case MouseOperation.ScrollOrZoom:
               Cursor = Cursors.SizeAll;
               if (Math.Abs(x) > Math.Abs(y))
               {
                  _thumbRect.X += x - _mouseOffsetX;
               }
               else
               {
                  // A zoom step of y = 10 moves X by 5 and shrinks the width by 10, keeping the
                  // center.
                  _thumbRect.X += (int)(y / (double)2);
                  _thumbRect.Width -= (y);
               }
               ThumbRectBoundaryCheck();
               break;
         }
         // As after a drag step, the proportions, the bound properties and the events follow
         // the rectangle, so the change survives a resize.
         UpdateThumbProportionsFromRect();
         this.InvalidateVisual();
         FireZoomScrollChanged();
         UpdateInteractionStatus();
         this.ThumbPosStart = this._thumbPos1;
         this.ThumbPosStop = this._thumbPos2;
      }

      /// <summary>
      /// First enforces the minimum width, then fills the whole control if the thumb is as wide as
      /// it, otherwise slides the thumb back inside. At a width of 400, X = 350 with a width of 100
      /// becomes X = 300.
      /// </summary>
      private void ThumbRectBoundaryCheck()
      {
         if (_thumbRect.Width <_minThumbSize)
         {
            _thumbRect.Width = _minThumbSize;
         }
         if (_thumbRect.Width >= _ctrlRect.Width - kThumbCosmeticEdgeWidth)
         {
            _thumbRect.Width = _ctrlRect.Width - kThumbCosmeticEdgeWidth;
            _thumbRect.X = _ctrlRect.Left;
         }
         else
         {
            if (_thumbRect.Right >= _ctrlRect.Right - kThumbCosmeticEdgeWidth)
               _thumbRect.X = _ctrlRect.Right - _thumbRect.Width - kThumbCosmeticEdgeWidth;
            if (_thumbRect.Left < _ctrlRect.Left)
               _thumbRect.X = _ctrlRect.Left;
         }
      }

      /// <summary>
      /// Traces the thumb's distance from the left and right control edges as three-digit numbers.
      /// </summary>
      void DebugWriteThumbPos()
      {
         Trace.WriteLine("L/R Dist from Edge:  " + _thumbRect.X.ToString("000") + "  " + ((_ctrlRect.Right) - (_thumbRect.Right)).ToString("000"));
      }

      /// <summary>
      /// With a width of 400 and the thumb from 100 to 200, the fractions are 0.25 and 0.5, and the
      /// size is 0.25. The result depends on a non-zero ActualWidth.
      /// </summary>
      private void UpdateThumbProportionsFromRect()
      {
         _thumbPos1 = _thumbRect.X / (double)ActualWidth;
         _thumbPos2 = _thumbRect.Right / (double)ActualWidth;
         _thumbSize = _thumbPos2 - _thumbPos1;
      }

      /// <summary>
      /// Bounded FIFO: after 8 entries, each new point drops the oldest.
      /// </summary>
      private void UpdateMousePath(Point location)
      {
         _mousePath.Enqueue(location);               // add this entry to the end of the queue
         if (_mousePath.Count > kMousePathHistoryMax)
            _mousePath.Dequeue();                    // pop back the earliest entry
      }

      private void GetAverageMousePath(out double xAverage, out double yAverage)
      {
         xAverage = 0;
         yAverage = 0;
         if (_mousePath.Count > 0)
         {
            double xSum = 0;
            double ySum = 0;
            foreach (var point in _mousePath)
            {
               xSum += point.X;
               ySum += point.Y;
            }
            xAverage = (xSum / _mousePath.Count);
            yAverage = (ySum / _mousePath.Count);
         }
      }

      /// <summary>
      /// Draws the background, the track border, the event markers and then the thumb, so the thumb
      /// sits over the markers.
      /// </summary>
      protected override void OnRender(DrawingContext drawingContext)
      {
         base.OnRender(drawingContext);
         Draw(drawingContext);
      }

      private void Draw(DrawingContext dc)
      {
         Rect rectBack = new Rect(0, 0, ActualWidth, ActualHeight);
         if (rectBack.Height == 0 || rectBack.Width == 0)
              return;


         // A thumb with no height means layout has not yet reached it, so it is laid out here
         // before drawing.
         if (_thumbRect.Height == 0)
            ResizeControl();

         Rect rectThumb = _thumbRect;

         dc.DrawRectangle(_lgBrushTrack, null, rectBack);
         Rect rectTrack = rectBack;
         // Insets the border by 1 px on each side (-2 / 2 = -1 in integer division).
         rectTrack.Inflate(-kInnerTrackOffset / 2, -1);
         dc.DrawRectangle(null, _thumbTrackPen, rectTrack);

            if (NormalizedEvents != null && NormalizedEvents.Any()) {
                foreach (var eventItem in NormalizedEvents) {
                Brush eventBrush;
                    if (eventItem.Item2 == true)
                    {
                        eventBrush = _eventIncludedBrush;
                    }
                    else
                    {
                        eventBrush = _eventExcludedBrush;
                    }


                    // Markers sit at 2 px plus the fraction of _innerTrackWidth. At a control
                    // width of 400, a marker at 0.5 starts at 2 + 196.5 = 198.5 px.
                    dc.DrawRectangle(eventBrush, null, new Rect((kInnerTrackOffset) + (_innerTrackWidth * eventItem.Item1), _thumbRect.Top + 1, _eventWidth, _thumbRect.Height - kInnerTrackOffset - 1));
                }
         }
         // While pressed, the outline of the press-time rectangle is drawn under the current
         // thumb, which gets an orange active outline and a thin slate outline.
         if (_mouseDown)
         {
            dc.DrawRectangle(null, _thumbPenPrevThumb, _thumbRectPrev);
            dc.DrawRectangle(_lgBrushThumb, null, _thumbRect);
            dc.DrawRectangle(null, _thumbPenActive, _thumbRect);
            dc.DrawRectangle(null, new Pen(Brushes.SlateGray, 1.0), _thumbRect);
         }
         else
         {
            dc.DrawRectangle(_lgBrushThumb, null, rectThumb);

            dc.DrawRectangle(null,
                             _thumbPenBorderOuter,
                rectThumb);

                // A black outline inset by 1 px sits inside the outer border.
                Rect rectThumbInner = rectThumb;
                rectThumbInner.Inflate(-1, -1);
                dc.DrawRectangle(null,
                                 new Pen(Brushes.Black, 1.0),
                                 rectThumbInner);
                
            }
        }
    
        /// <summary>
        /// Sets the thumb from a start and a width. Writing ThumbPosStart can rebuild the rectangle
        /// against the old stop, but the assignments that follow the property writes set the final
        /// rectangle. No minimum width or start-below-stop check applies; a start of 0.25 and a
        /// range of 0.1 at a width of 400 give X = 100 and a width of 40.
        /// </summary>
        public void SetThumbProportionalRange(double startPos, double range)   // automation
        {
            ThumbPosStart = startPos;
            ThumbPosStop = startPos + range;
            _thumbSize = range;
            if (startPos == 0)
               _thumbRect.X = 0;
            else
               _thumbRect.X = (int)(ActualWidth * startPos);
            _thumbRect.Width = (int)(ActualWidth * _thumbSize);
            this.InvalidateVisual();
        }

      /// <summary>
      /// A start not below the end is ignored without error. Pixel values are truncated to whole
      /// numbers.
      /// </summary>
      public void SetThumbProportionalPositions(double startPos, double endPos)
      {
         if (startPos >= endPos)
            return;

         ThumbPosStart = startPos;
         ThumbPosStop = endPos;
         _thumbSize = endPos-startPos;
         if (startPos == 0)
            _thumbRect.X = 0;
         else
            _thumbRect.X = (int)(ActualWidth*startPos);
         _thumbRect.Width = (int)(ActualWidth*_thumbSize);
         // A thumb too narrow is widened to 16 px, and X moves left by half the range. At a width
         // of 400, 0.5–0.52 gives a width of 8, so the width becomes 16 and X = 400 × 0.49 = 196.
         if (_thumbRect.Width < _minThumbSize)
         {
            _thumbRect.Width = _minThumbSize;
            double oneHalfRange = (endPos - startPos) / 2;
            _thumbRect.X = (int)(ActualWidth * (startPos - oneHalfRange));
         }
         this.InvalidateVisual();
      }

      /// <summary>
      /// Jumps the thumb beside a click outside it, keeping its width.
      /// </summary>
      public void ShiftThumb()
      {
         if (_currOperation != MouseOperation.ShiftRange)
            return;

         double normX = _mouseCurrPos.X / (double)_ctrlRect.Width;
         double deltaDir = (_mouseCurrPos.X < _thumbRect.Left) ? 1 : -1;

         // With a click left of the thumb, the start goes just before the click. At a width of 400
         // with a size of 0.25, a click at 40 gives a start of 0.08, a stop of 0.33 and X = 32. A
         // right-side click at 360 gives a stop of 0.92, a start of 0.67 and X = 268.
         if (_mouseCurrPos.X < _thumbRect.Left)
         {
            _thumbPos1 = normX - kShiftMakeup;          // -.02 is a make up to aim at the new thumb center
            if (_thumbPos1 < 0)
               _thumbPos1 = 0;
            _thumbPos2 = _thumbPos1 + _thumbSize;
            if (_thumbPos1 == 0)
               _thumbRect.X = 0;
            else
               _thumbRect.X = (int)(ActualWidth * _thumbPos1);
         }
         else
         {
            _thumbPos2 = normX + kShiftMakeup;          // .02 is a make up to aim at the new thumb center
            if (_thumbPos2 > 1)
               _thumbPos2 = 1;
            _thumbPos1 = _thumbPos2 - _thumbSize;
            _thumbRect.X = (int)(ActualWidth * _thumbPos1);
         }
         // deltaDir is 1 for a click left of the thumb, which GetScrollDirection reports as Left;
         // -1 reports Right.
         _scrollDirection = GetScrollDirection(deltaDir);
         _zoomDirection = ZoomDirection.None;
         InvalidateVisual();
      }


      /// <summary>
      /// A negative delta gives Out, a positive one In, and zero None.
      /// </summary>
      private ZoomDirection GetZoomDirection(double deltaX)
      {
         ZoomDirection dir = ZoomDirection.None;

         if (deltaX < 0)
            return ZoomDirection.Out;
         if (deltaX > 0)
            return ZoomDirection.In;
         return dir;
      }

      /// <summary>
      /// Deltas are previous minus current, so a negative value (pointer moved right) reports
      /// Right, and a positive one reports Left.
      /// </summary>
      private ScrollDirection GetScrollDirection(double deltaX)
      {
         ScrollDirection dir = ScrollDirection.None;

         if (deltaX < 0)
            return ScrollDirection.Right;
         if (deltaX > 0)
            return ScrollDirection.Left;
         return dir;
      }

      /// <summary>
      /// True for any range short of the full 0–1 span; decides which way a double click toggles.
      /// </summary>
      private bool IsZoomed()
      {
         return ((_thumbPos1 > 0) || (_thumbPos2 < 1));
      }
   }
}
