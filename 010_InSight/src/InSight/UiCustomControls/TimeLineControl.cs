/*
 * Draws a horizontal timeline on which each event is a vertical bar, coloured by its good/bad
 * flag. Events are (position, flag) pairs, and a bar's x offset is its position divided by
 * TimeLineDuration, scaled to the control's width. Changing any of the six dependency properties,
 * or adding or removing items in the Events collection, calls InvalidateVisual, so OnRender
 * redraws everything. OnEventsChanged keeps a subscription to whichever collection Events
 * currently holds, so edits to that collection reach the control.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace InSight.UiCustomControls
{
    /// <summary>
    /// Custom control to show events with two colours on a timeline
    /// </summary>
    public class TimeLineControl : Control
    {
        /// <summary>
        /// Dependency properties /////////////////////
        /// </summary>
        public static readonly DependencyProperty EventsProperty;
        public static readonly DependencyProperty TimelineDurationProperty;
        public static readonly DependencyProperty EventWidthProperty;
        public static readonly DependencyProperty EventBrushGoodProperty;
        public static readonly DependencyProperty EventBrushBadProperty;
        public static readonly DependencyProperty TimeLineBrushProperty;

        /// <summary>
        /// Registers the six properties and their change callbacks. Bindings and styles find each
        /// property by the name string passed to Register, not by the field name, so these strings
        /// match the wrapper property names. The last step makes the control use a style keyed to
        /// its own type instead of Control's.
        /// </summary>
        static TimeLineControl()
        {
            // Register Events dependency property
            EventsProperty = DependencyProperty.Register(
                "Events",
                typeof(ObservableCollection<Tuple<long, bool>>),
                typeof(TimeLineControl),
                new PropertyMetadata(
                    null,
                    OnEventsChanged
                )
            );

            // Register TimeLineDuration dependency property
            TimelineDurationProperty = DependencyProperty.Register(
                "TimeLineDuration",
                typeof(long),
                typeof(TimeLineControl),
                new PropertyMetadata(1L, OnTimelineDurationChanged)
            );

            // Register EventWidth dependency property
            EventWidthProperty = DependencyProperty.Register(
                "EventWidth",
                typeof(double),
                typeof(TimeLineControl),
                new PropertyMetadata(1.0, OnEventWidthChanged)
            );

            // Register EventGoodBrush dependency property
            EventBrushGoodProperty = DependencyProperty.Register(
                "EventGoodBrush",
                typeof(System.Windows.Media.Brush),
                typeof(TimeLineControl),
                new PropertyMetadata(
                    System.Windows.Media.Brushes.Green,
                    OnEventGoodBrushChanged
                )
            );

            // Register EventBadBrush dependency property
            EventBrushBadProperty = DependencyProperty.Register(
                "EventBadBrush",
                typeof(System.Windows.Media.Brush),
                typeof(TimeLineControl),
                new PropertyMetadata(
                    System.Windows.Media.Brushes.Red,
                    OnEventBadBrushChanged
                )
            );

            // Register TimeLineBrush dependency property
            TimeLineBrushProperty = DependencyProperty.Register(
                "TimeLineBrush",
                typeof(System.Windows.Media.Brush),
                typeof(TimeLineControl),
                new PropertyMetadata(
                    System.Windows.Media.Brushes.White,
                    OnTimeLineBrushChanged
                )
            );

            // This line sets the default style key for the control.
            DefaultStyleKeyProperty.OverrideMetadata(
                typeof(TimeLineControl),
                new FrameworkPropertyMetadata(typeof(TimeLineControl))
            );
        }

        /// <summary>
        /// Gives each control its own Events collection so instances never share one.
        /// </summary>
        public TimeLineControl()
        {
            // SetCurrentValue changes Events from null to this collection, so OnEventsChanged runs
            // and subscribes to it before anything else is added.
            SetCurrentValue(EventsProperty, new ObservableCollection<Tuple<long, bool>>());
        }

        /// <summary>
        /// Wrapper for TimeLineData ////////////////////////
        /// </summary>
        public ObservableCollection<Tuple<long, bool>> Events
        {
            // Each control starts with its own collection, so adding to it on one control does
            // not change any other.
            get => (ObservableCollection<Tuple<long, bool>>)GetValue(EventsProperty);
            set => SetValue(EventsProperty, value);
        }

        /// <summary>
        /// Length of the timeline, in the same units as each event's position. The default is 1,
        /// and a value of 0 makes OnRender draw only the background.
        /// </summary>
        public long TimeLineDuration
        {
            get => (long)GetValue(TimelineDurationProperty);
            set => SetValue(TimelineDurationProperty, value);
        }

        /// <summary>
        /// Property changed callbacks (Observer pattern) ///////
        /// </summary>
        private static void OnEventsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The callback is static and receives the object as a DependencyObject, so it is cast
            // back to reach the instance methods.
            if (d is not TimeLineControl control)
                return;

            // unsubscribe
            if (
                e.OldValue
                is INotifyCollectionChanged oldCollection
            )
            {
                // The old collection keeps a reference to this handler until it is removed here.
                // Without this step, edits to a collection the control no longer shows would still
                // trigger redraws.
                oldCollection.CollectionChanged -= control.OnEventsCollectionChanged;
            }

            // subscribe
            if (
                e.NewValue
                is INotifyCollectionChanged newCollection
            )
            {
                // Subscribes to the new collection so that later Add, Remove or Clear calls on it
                // also redraw. A null value subscribes to nothing.
                newCollection.CollectionChanged += control.OnEventsCollectionChanged;
            }

            // rerender
            control?.InvalidateVisual();
        }

        /// <summary>
        /// Every kind of collection change redraws the whole control, because OnRender always draws
        /// from the full Events list.
        /// </summary>
        private void OnEventsCollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
        {
            // rerender
            InvalidateVisual();
        }

        /// <summary>
        /// Only a redraw is needed here, because positions are computed from TimeLineDuration at
        /// render time.
        /// </summary>
        private static void OnTimelineDurationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            (d as TimeLineControl)?.InvalidateVisual();
        }

        /// <summary>
        /// Wrapper for EventWidth ////////////////////////
        /// </summary>
        public double EventWidth
        {
            // Bar width in pixels. OnRender also subtracts it from the usable track width so that
            // a bar at the end of the timeline still fits.
            get => (double)GetValue(EventWidthProperty);
            set => SetValue(EventWidthProperty, value);
        }

        public System.Windows.Media.Brush EventGoodBrush
        {
            get => (System.Windows.Media.Brush)GetValue(EventBrushGoodProperty);
            set => SetValue(EventBrushGoodProperty, value);
        }

        public System.Windows.Media.Brush EventBadBrush
        {
            get => (System.Windows.Media.Brush)GetValue(EventBrushBadProperty);
            set => SetValue(EventBrushBadProperty, value);
        }

        public System.Windows.Media.Brush TimeLineBrush
        {
            get => (System.Windows.Media.Brush)GetValue(TimeLineBrushProperty);
            set => SetValue(TimeLineBrushProperty, value);
        }

        /// <summary>
        /// Property changed callbacks (Observer pattern) for EventWidth ///////
        /// </summary>
        private static void OnEventWidthChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TimeLineControl control)
                return;

            // rerender
            control?.InvalidateVisual();
        }

        private static void OnEventGoodBrushChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TimeLineControl control)
                return;

            // rerender
            control?.InvalidateVisual();
        }

        private static void OnEventBadBrushChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TimeLineControl control)
                return;

            // rerender
            control?.InvalidateVisual();
        }

        private static void OnTimeLineBrushChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TimeLineControl control)
                return;

            // rerender
            control?.InvalidateVisual();
        }

        /// <summary>
        /// Fills the background, then draws one full-height rectangle per event. Events later in
        /// the list are painted over earlier ones where they overlap.
        /// </summary>
        protected override void OnRender(DrawingContext dc)
        {
            // Call the base class's OnRender method to ensure any default rendering is preserved.
            base.OnRender(dc);

            // Calculate position to draw events
            // position_pixels = (position / timeline_duration) * (control_width - event_width)
            double pixelWidth = Math.Max(0, this.ActualWidth - EventWidth);
            // Math.Max keeps the track width at zero or above when the control is narrower than
            // one event bar.
            double pixelHeight = this.ActualHeight;

            // Draw background
            dc.DrawRectangle(
                TimeLineBrush, 
                null, 
                new Rect(0, 0, pixelWidth, pixelHeight)
            );

            // Returning here skips the division below when the duration is zero. The background
            // has already been drawn.
            if (Events == null || TimeLineDuration == 0)
                return;

            double eventPixelWidth = EventWidth;

            foreach ( Tuple<long, bool> event_tuple in Events)
            {
                // For example, with ActualWidth 500 and EventWidth 10, pixelWidth is 490. An event
                // at 250 of a duration of 1000 gets x = 0.25 * 490 = 122.5, and one at 1000 gets x
                // = 490, so its right edge reaches 500. Positions outside 0 to TimeLineDuration
                // fall outside the track.
                double x_pos = (event_tuple.Item1 / (double)TimeLineDuration) * pixelWidth;
                // A true flag uses EventGoodBrush, which defaults to green, and false uses
                // EventBadBrush, which defaults to red.
                System.Windows.Media.Brush brush = event_tuple.Item2 ? EventGoodBrush : EventBadBrush;
                dc.DrawRectangle(
                    brush, 
                    null, 
                    new Rect(x_pos, 0, eventPixelWidth, pixelHeight)
                );
            }
        }
    }
}
