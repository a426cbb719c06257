/*
 * Holds the data a timeline view binds to and raises PropertyChanged for each change. That data is
 * a set of events whose positions are normalized to 0..1, a status line, and a thumb range kept
 * both as text and as start and stop numbers. UpdateEventData converts raw long positions into
 * fractions of a duration, and GenerateTestData fills the same property with random events.
 * OnUserInteracted takes the formatted strings from ZoomScrollStatusEventArgs and sends them
 * through the setters, which add "Operation: " and "Range: " prefixes.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;

namespace InSight.UiCustomControls
{
    public class TimeLineViewModel : INotifyPropertyChanged
    {
        private ObservableCollection<Tuple<double, bool>> _normalizedEvents;
        private string _controlStatus;
        private string _thumbRange;
        private double _thumbRangeStart;
        private double _thumbRangeStop;

        public TimeLineViewModel()
        {
            // This writes the field directly and skips the setter's prefix, so the status starts
            // empty rather than "Operation: ".
            _controlStatus = "";
            // Goes through the setter, so the stored text becomes "Range: (-, -)".
            ThumbRange = "(-, -)";
            ThumbRangeStart = 0.5;
            ThumbRangeStop = 1.0;
        }

        public void GenerateTestData()
        {
            ObservableCollection<Tuple<double, bool>> events = new ObservableCollection<Tuple<double, bool>>();
            
            // Seeding from the clock gives a different series on each call.
            Random random = new Random((int)DateTime.Now.Ticks);

            // Generate uniform event series
            int timeLineGroups = 10;
            double period = 1.0 / timeLineGroups;

            double event_start = 0;
            double event_stop = period;
            // Steps a window of width 0.1 across 0..1 and fills each window with its own random
            // events.
            while(event_stop < 1.0)
            {
                // The upper bound of Next is exclusive, so each window gets 0 to 9 events.
                int num_bars = random.Next(0, 10);
                for(int i = 0; i < num_bars; i++)
                {
                    double event_location = random.NextDouble();
                    // Places the event uniformly inside the current window. For example, a window
                    // of 0.3..0.4 with event_location 0.5 gives 0.35.
                    double event_num = event_start + event_location*(event_stop - event_start);
                    // Each event gets a true or false flag with equal chance.
                    bool bad_or_good = random.NextDouble() < 0.5 ? true : false;
                    Tuple<double, bool> event_loc = new Tuple<double, bool>(event_num, bad_or_good);
                    events.Add(event_loc);
                }

                event_stop += period;
                event_start += period;
            }

            // Replaces the whole collection instead of editing the old one, so listeners are told
            // through PropertyChanged, not CollectionChanged.
            NormalizedEvents = events;
        }

        /// <summary>
        /// Builds a new collection of (position / duration, flag) pairs in the original order. The
        /// division is done in double, so a zero duration gives infinity or NaN rather than an
        /// exception.
        /// </summary>
        public void UpdateEventData(ObservableCollection<Tuple<long, bool>> events, double timelineDuration)
        {
            // Normalize to time duration
            var normalizedEvents = new ObservableCollection<Tuple<double, bool>>();

            foreach ( Tuple<long, bool> event_tuple in events)
            {
                // For example, (250, true) with a duration of 1000 becomes (0.25, true).
                Tuple<double, bool> event_normalized = new Tuple<double, bool>(
                    event_tuple.Item1/timelineDuration, 
                    event_tuple.Item2
                );
                normalizedEvents.Add(event_normalized);
            }

            NormalizedEvents = normalizedEvents;
        }

        /// <summary>
        /// View dependent properties /////////
        /// </summary>
        public ObservableCollection<Tuple<double, bool>> NormalizedEvents
        {
            get { return _normalizedEvents; }
            set
            {
                _normalizedEvents = value;
                OnPropertyChanged("NormalizedEvents");
            }
        }

        public string ControlStatus
        {
            get { return _controlStatus; }
            set 
            {
                // The stored and returned value includes the prefix, so assigning the getter's
                // result back would add "Operation: " a second time.
                _controlStatus = "Operation: " + value;
                OnPropertyChanged("ControlStatus");
            }    
        }

        public string ThumbRange
        {
            get { return _thumbRange; }
            set 
            {
                // As with ControlStatus, the prefix is stored, and the getter returns "Range: "
                // followed by the value that was set.
                _thumbRange = "Range: " + value;
                OnPropertyChanged("ThumbRange");
            }
        }

        public double ThumbRangeStart
        {
            get { return _thumbRangeStart; }
            set 
            {
                // PropertyChanged is raised only when the value actually changes, so a binding
                // that writes back the same number raises no event.
                if (_thumbRangeStart == value)
                    return;

                _thumbRangeStart = value;

                OnPropertyChanged("ThumbRangeStart");
            }
        }

        public double ThumbRangeStop
        {
            get { return _thumbRangeStop; }
            set 
            {
                if (_thumbRangeStop == value)
                    return;
                    
                _thumbRangeStop = value;

                OnPropertyChanged("ThumbRangeStop");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// This handler has the standard event-handler signature, and the sender is not used. Both
        /// strings pass through setters that add a prefix and always raise PropertyChanged.
        /// </summary>
        public void OnUserInteracted(object sender, ZoomScrollStatusEventArgs e)
        {
            ControlStatus = e.Operation;
            ThumbRange = e.Range;
        }
    }

    /// <summary>
    /// Args for ZoomScrollStatus ////////
    /// </summary>
    public class ZoomScrollStatusEventArgs : EventArgs
    {
        public string Operation { get; set; }
        public string Range { get; set; }

        // Constructor
        public ZoomScrollStatusEventArgs(string operation, string zoomDirection, string scrollDirection, double rangeStart, double rangeStop)
        {
            // For example, ("Zoom", "In", "None", 0.25, 0.5) gives Operation "Zoom (Zoom: In |
            // Scroll: None)" and Range "(0.25, 0.50)". The range uses two decimals in the current
            // culture's format.
            Operation = operation + $" (Zoom: {zoomDirection} | Scroll: {scrollDirection})";
            Range = $"({rangeStart:0.00}, {rangeStop:0.00})";
        }
    }
}
