/*
 * Fires captures on every available camera at a fixed interval from a dedicated high-priority
 * background thread, and drives a 100 ms tick counter for a progress display on the UI thread.
 * Start signals the thread and resets statistics. The thread schedules each trigger against a
 * stopwatch target, so sleep overshoot does not accumulate. Stop clears the running flag, and the
 * inner loop then ends after its current sleep. Each trigger gets a new sync group id, calls the
 * capture manager, records the interval since the previous trigger and restarts the tick counter.
 */
using InSight.CaptureManagement;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Timers;
using Timer = System.Timers.Timer;

namespace InSight.UiMain.UiAerial
{
    internal class IntervalTrigger
    {
        private readonly DataEvent<uint> _triggerIntervalDataEvent;
        private readonly DataEvent<uint> _triggerIntervalMinDataEvent;
        private readonly DataEvent<uint> _triggerIntervalMaxDataEvent;
        private readonly CaptureManager _captureManager;
        private readonly Timer _tickTimer;
        /// <summary>
        /// When true, a run triggers once as soon as it starts, before waiting the first interval.
        /// </summary>
        private bool _captureImmediately = true;
        private int _tickCountUp;
        private int _tickCountEnd;
        private int _captureCount;
        private double _lastCaptureTimeMs;
        private DateTime _startTime;
        private Guid _currentSyncGroupId = Guid.Empty;
        /// <summary>
        /// Milliseconds between successive triggers since the last Start; the first entry is
        /// measured from Start itself.
        /// </summary>
        private List<double> _intervals = new();

        private readonly Thread?  _thread;
        private bool _isThreadRunning;
        private bool _isIntervalRunning;
        /// <summary>
        /// Auto-reset: each Set releases one WaitOne, so one Start begins one run of the inner
        /// loop.
        /// </summary>
        private readonly AutoResetEvent _startIntervalEvent = new AutoResetEvent(false);

        public IntervalTrigger(CaptureManager captureManager, 
            DataEvent<uint> triggerIntervalDataEvent, 
            DataEvent<uint> triggerIntervalMinDataEvent, 
            DataEvent<uint> triggerIntervalMaxDataEvent,
            bool captureImmediately = true)
        {
            _captureManager = captureManager ?? throw new ArgumentNullException(nameof(captureManager));
            _triggerIntervalDataEvent = triggerIntervalDataEvent;
            _triggerIntervalMinDataEvent = triggerIntervalMinDataEvent;
            _triggerIntervalMaxDataEvent = triggerIntervalMaxDataEvent;
            // Ticks are 100 ms units, matching the division by 100 in Start.
            _tickTimer = new Timer(100);
            _tickTimer.Elapsed += OnTickTimeOut;
            _tickTimer.AutoReset = true;
            _captureImmediately = captureImmediately;

            _thread = new Thread(ThreadMain)
            {
                Name = nameof(IntervalTrigger),
                Priority = ThreadPriority.Highest,
                IsBackground = true
            };
            _thread.Start();
            // The outer loop checks this flag only between runs. The thread is a background
            // thread, so it does not keep the process alive.
            Termination.OnBeginTerminate += () =>
            {
                _isThreadRunning = false;
            };
        }

        public bool Start()
        {
            _startIntervalEvent.Set();
            _startTime = DateTime.Now;
            _lastCaptureTimeMs = 0;
            _intervals.Clear();
            // Number of 100 ms ticks per interval; e.g. 2550 ms gives 25 through integer division.
            _tickCountEnd = (int)IntervalMs / 100;
            _tickCountUp = 0;
            _captureCount = 0;
            // Marshalled to the UI thread because handlers update bound display state.
            Caliburn.Micro.Execute.BeginOnUIThread(() => TickEvent?.Invoke(_tickCountUp, _tickCountEnd));
            return true;
        }
        public void Stop()
        {
            _isIntervalRunning = false;
            // Clears any signal not yet consumed, so a pending Start does not begin a new run
            // after this Stop.
            _startIntervalEvent.Reset();
            _tickTimer?.Stop();
        }

        public uint IntervalMs
        {
            get => _triggerIntervalDataEvent.Data;
            set
            {
                // Clamped to the current bounds; e.g. with a minimum of 500 and a maximum of
                // 10000, setting 100 stores 500.
                _triggerIntervalDataEvent.Data = Math.Clamp(value, MinimumIntervalMs, MaximumIntervalMs);
            }
        }

        public int CaptureCount => _captureCount;
        public uint MinimumIntervalMs => _triggerIntervalMinDataEvent.Data;
        public uint MaximumIntervalMs => _triggerIntervalMaxDataEvent.Data;
        public List<double> Intervals => _intervals;
        public Guid CurrentSyncGroupId => _currentSyncGroupId;

        public event Action<int, int> TickEvent;
        public event Action<string> DebugStatus; // For UI display of statistics

        private void ResetTickCounter()
        {
            _tickTimer.Stop();
            _tickCountUp = 0;
            _tickTimer.Start();
            Caliburn.Micro.Execute.BeginOnUIThread(() => TickEvent?.Invoke(_tickCountUp, _tickCountEnd));
        }
        /// <summary>
        /// Runs on a thread-pool thread for every timer tick. It stops reporting once the count
        /// passes _tickCountEnd, though the timer keeps running until the next reset.
        /// </summary>
        private void OnTickTimeOut(object sender, ElapsedEventArgs e)
        {
            _tickCountUp++;
            if(_tickCountUp <= _tickCountEnd)
                Caliburn.Micro.Execute.BeginOnUIThread(() => TickEvent?.Invoke(_tickCountUp, _tickCountEnd-1));
        }
        /// <summary>
        /// Times are measured from Start; e.g. triggers at 20 ms and 2030 ms record intervals of 20
        /// and 2010. DebugStatus is raised on the trigger thread, not the UI thread.
        /// </summary>
        private void UpdateStatistics()
        {
            var elapsed = DateTime.Now - _startTime;
            double currentTimeMs = elapsed.TotalMilliseconds;
            double intervalMs = currentTimeMs - _lastCaptureTimeMs;
            _lastCaptureTimeMs = currentTimeMs;
            _intervals.Add(intervalMs);

            // Echo stats
            string status = $"T: {currentTimeMs / 1000.0:F2} I: {intervalMs / 1000.0:F2} #: {_captureCount}";
            DebugStatus?.Invoke(status);
        }
        /// <summary>
        /// Targets are multiples of IntervalMs from the stopwatch start. IntervalMs is read on each
        /// pass, so a change applies from the next target onward. If a trigger is late, it fires at
        /// once with a warning; e.g. with 1000 ms, finishing at 1200 means the next target of 2000
        /// still stands.
        /// </summary>
        private void ThreadMain()
        {
            _isThreadRunning = true;
            while (_isThreadRunning)
            {
                _startIntervalEvent.WaitOne();
                _isIntervalRunning = true;
                var sw = new Stopwatch();
                sw.Start();
                long nextTargetMs = 0;
                if (_captureImmediately)
                {
                    OnTrig();
                }

                while (_isIntervalRunning)
                {
                    nextTargetMs += IntervalMs;
                    long current = sw.ElapsedMilliseconds;
                    long delay = nextTargetMs - current;
                    if (delay > 0)
                    {
                        Thread.Sleep((int)delay);
                    }
                    else
                    {
                        Logger.LogWarning($"IntervalTrigger delayed {-delay}ms");
                    }
                    OnTrig();
                }
            }
        }
        /// <summary>
        /// The running check skips a trigger that comes due after Stop cleared the flag during a
        /// sleep.
        /// </summary>
        private void OnTrig()
        {
            if (_isIntervalRunning)
            {
                _currentSyncGroupId = Guid.NewGuid();
                _captureCount++;
                _captureManager.TriggerCapture(GetTriggeredCameras(), "IntervalTrigger", _currentSyncGroupId);
                UpdateStatistics();
                ResetTickCounter();
            }
        }
        /// <summary>
        /// Takes every key in AvailableCameras at the moment of each trigger.
        /// </summary>
        private IEnumerable<string> GetTriggeredCameras()
        {
            return _captureManager.AvailableCameras.Keys;
        }
    }
}
