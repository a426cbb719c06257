/*
 * Drives the process control strip from the process manager's progress reports and keeps a running
 * estimate of the remaining time. When the manager starts a job it calls the delegate installed in
 * the constructor. That delegate records the cancel action, enters the running state, starts a
 * one-second timer and returns this object as the progress bar. Progress calls update the counts
 * under a lock, refine the average time per image shared through the estimated-time data event,
 * and rebuild the info text. The timer counts the estimate down between reports, and Close returns
 * to idle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.ImageFiles;
using InSight.Process;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiProgressBar;

namespace InSight.UiMain
{
    class ProcessController : ICancelableProgressBar, IProgressBar
    {
        /// <summary>
        /// Serializes the progress calls and timer ticks that read and write the counters, state
        /// and estimate.
        /// </summary>
        private object _lock = new object();
        private ProcessManager _processManager;
        private DispatcherTimer _clock;
        private DateTime _processStartTime = DateTime.MinValue;
        private int _noOfImagesProcessedWhenTimeStarts;
        /// <summary>
        /// Durations of single-image steps in milliseconds, cleared at each start; their average
        /// becomes ExpectedProcessTimeMs.
        /// </summary>
        private List<double> _processTimeMsList = new List<double>();
        private TimeSpan _estimatedTimeToFinish = TimeSpan.Zero;

        private enum State
        {
            idle,
            running,
            cancelling
        }

        /// <summary>
        /// Kept in the injected data event rather than a field, so the latest per-image average
        /// survives between jobs and reaches whoever shares that event.
        /// </summary>
        private long ExpectedProcessTimeMs
        {
            get { return _estimatedProcessingTimeMs.Data; }
            set { _estimatedProcessingTimeMs.Data = value; }
        }

        private readonly DataEvent<long> _estimatedProcessingTimeMs;
        private readonly ProcessControlViewModel _processControlViewModel;
        private readonly ImageFileManager _imageFileManager;

        private Action _cancelAction;

        private int _noOfImagesToProcess;
        private int _noOfImagesProcessed;
        private State _state;

        public ProcessController(ImageFileManager imageFileManager, ProcessManager processManager, ProcessControlViewModel processControlViewModel, DataEvent<long> estimatedProcessingTime)
        {
            _imageFileManager = imageFileManager;
            _processManager = processManager;
            _processControlViewModel = processControlViewModel;
            _estimatedProcessingTimeMs = estimatedProcessingTime;

            // The stop button cancels the current job through the same path as
            // ICancelableProgressBar.Cancel.
            _processControlViewModel.StopEvent += Cancel;
            _processManager.CreateProgressBarDelegate = (string s, Action action) =>
            {
                _state = State.running;
                _cancelAction = action;
                StartProcessing();
                return this;
            };

            _clock = new DispatcherTimer();
            _clock.Interval = TimeSpan.FromMilliseconds(1000);
            _clock.Tick += (object sender, EventArgs args) =>
            {
                OnClockTick();
            };
        }

        void ICancelableProgressBar.Cancel()
        {
            Cancel();
        }

        void IProgressBar.Close()
        {
            // Idle state makes the info text built inside the lock empty; the view model is
            // stopped after the lock is released.
            lock (_lock)
            {
                _state = State.idle;
                _clock.Stop();
                UpdateProgressText();
            }
            _processControlViewModel.Stop();
            _processControlViewModel.Info = string.Empty;
        }

        int IProgressBar.GetMax()
        {
            return _noOfImagesToProcess;
        }

        int IProgressBar.GetProgress()
        {
            return _noOfImagesProcessed;
        }

        Task IProgressBar.IncrementProgress()
        {
            lock (_lock)
            {
                _noOfImagesProcessed++;
                UpdateEstimatedEndTime();
                UpdateProgressText();
            }

            return Task.CompletedTask;
        }

        Task IProgressBar.SetMax(int max)
        {
            lock (_lock)
            {
                _noOfImagesToProcess = max;
                UpdateEstimatedEndTime();
                UpdateProgressText();
            }

            return Task.CompletedTask;
        }

        Task IProgressBar.SetProgress(int step)
        {
            lock (_lock)
            {
                _noOfImagesProcessed = step;
                UpdateEstimatedEndTime();
                UpdateProgressText();
            }

            return Task.CompletedTask;
        }

        Task IProgressBar.SetTextAndProgress(string stepText, int step)
        {
            lock (_lock)
            {
                _noOfImagesProcessed = step;
                UpdateEstimatedEndTime();
                UpdateProgressText();
            }

            return Task.CompletedTask;
        }

        Task IProgressBar.UpdateProgress(int deltaStep, string stepText)
        {
            lock (_lock)
            {
                _noOfImagesProcessed += deltaStep;
                UpdateEstimatedEndTime();
                UpdateProgressText();
            }

            return Task.CompletedTask;
        }

        private void Cancel()
        {
            // Only a running job can be cancelled, so repeated clicks call the cancel action once
            // per job. The estimate shrinks to one image's expected time; for example, 2000 ms
            // shows 00:00:03.
            if (_state == State.running)
            {
                _state = State.cancelling;
                _estimatedTimeToFinish = TimeSpan.FromMilliseconds(ExpectedProcessTimeMs);
                UpdateProgressText();
                _cancelAction?.Invoke();
            }
        }

        private void StartProcessing()
        {
            _processControlViewModel.Start();
            _processStartTime = DateTime.Now;
            _processTimeMsList.Clear();
            _clock.Start();
        }

        private void UpdateEstimatedEndTime()
        {
            if (_state != State.running)
            {
                return;
            }

            // A sample is taken only when exactly one image finished since the last update and a
            // start time exists. Jumps of several images, or SetMax calls that leave the count
            // unchanged, add no sample but still reset the reference time below. Samples of 100 ms
            // or less are dropped.
            if (_noOfImagesProcessed - _noOfImagesProcessedWhenTimeStarts == 1 && _processStartTime != DateTime.MinValue)
            {
                double ms = (DateTime.Now - _processStartTime).TotalMilliseconds;
                if (ms > 100)
                {
                    _processTimeMsList.Add(ms);
                }
            }

            _processStartTime = DateTime.Now;
            _noOfImagesProcessedWhenTimeStarts = _noOfImagesProcessed;

            // Start image calculation
            if (_processTimeMsList.Count > 0)
            {
                ExpectedProcessTimeMs = (long)_processTimeMsList.Average();
            }
            // End image calculation

            double remainingMs = (_noOfImagesToProcess - _noOfImagesProcessed) * ExpectedProcessTimeMs;
            Logger.LogDebug($"Estimated processing time: {ExpectedProcessTimeMs}");
            // With no samples yet, the previous ExpectedProcessTimeMs is used. Example: 10 images,
            // 4 done and an average of 2000 ms give 6 × 2000 = 12000 ms remaining.
            _estimatedTimeToFinish = TimeSpan.FromMilliseconds(remainingMs);
            // Restarting the timer puts the next tick a full second away, so the countdown does
            // not drop right after a fresh estimate.
            _clock.Stop();
            _clock.Start();
        }

        private void OnClockTick()
        {
            lock (_lock)
            {
                TimeSpan second = TimeSpan.FromSeconds(1);
                // The estimate never goes below zero; once under one second it stays put until the
                // next report.
                if (_estimatedTimeToFinish >= second)
                {
                    _estimatedTimeToFinish -= second;
                }
                UpdateProgressText();
            }
        }

        private void UpdateProgressText()
        {
            // One second is added for display: 12000 ms remaining shows 00:00:13, and zero shows
            // 00:00:01. In the idle state the text stays empty.
            TimeSpan t = _estimatedTimeToFinish + TimeSpan.FromSeconds(1);
            string est = Strings.Lookup("Generic", "Est.time");
            string info = string.Empty;
            
            if (_state == State.running)
            {
                info = $"{_noOfImagesProcessed}/{_noOfImagesToProcess} Est. time: {t.Hours:D2}:{t.Minutes:D2}:{t.Seconds:D2}";
            }
            else if (_state == State.cancelling)
            {
                info = $"{Strings.Lookup("Generic", "Cancelling")}, {est}: {t.Hours:D2}:{t.Minutes:D2}:{t.Seconds:D2}";
            }

            // The text is posted to the UI thread without waiting, so the lock is not held while
            // the view updates.
            Execute.BeginOnUIThread(() =>
            {
                _processControlViewModel.Info = info;
            });
        }
    }
}
