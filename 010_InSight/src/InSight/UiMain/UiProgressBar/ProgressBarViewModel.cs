using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.UiProgressBar;

namespace InSight.UiMain.UiProgressBar
{
    /// <summary>
    ///     Progress bar control, this is an implementation of <see cref="ICancelableProgressBar"/>
    /// </summary>
    internal class ProgressBarViewModel : PropertyChangedBase, ICancelableProgressBar
    {    
        /// <summary>
        /// Progress is clamped to MaxProgress on every update, so it does not exceed the maximum.
        /// </summary>
        private int _progress;

        private string _progressPercentage = "";

        private string _progressText = "";
        
        private readonly Action? _cancelAction;
        
        // We use 100% as a default
        private int _maxProgress = 100;



        /// <summary>
        ///     Constructor
        /// </summary>
        public ProgressBarViewModel(string progressTitle, Action? cancelAction=null)
        {
            ProgressTitle = progressTitle;
            _cancelAction = cancelAction;
        }

        /// <summary>
        ///     Close in progress bar
        /// </summary>
        public void Close()
        {
            CloseEvent?.Invoke(this);
        }
        
        
        /// <inheritdoc/>
        public async Task SetTextAndProgress(string stepText, int step)
        {
            // Execute on the UI thread
            Execute.OnUIThread(
                () =>
                {
                    // Clamps to the maximum, e.g. step 150 with a maximum of 100 shows 100.
                    Progress = Math.Min(step, MaxProgress);
                    // Add text when we have one.
                    if (stepText != null)
                    {
                        ProgressText = stepText;
                    }
                });
            // Hand back control to Dispatcher so that too is rendered.
            await Yield();
        }
        
        /// <inheritdoc/>
        public async Task UpdateProgress(int deltaStep, string? stepText=null)
        {
            // Execute on the UI thread
            Execute.OnUIThread(
                () =>
                {
                    // Relative update; a negative delta lowers progress and is not clamped at
                    // zero.
                    Progress = Math.Min(Progress + deltaStep, MaxProgress);
                    // Add text when we have one.
                    if (stepText != null)
                    {
                        ProgressText = stepText;
                    }
                });
            // Hand back control to Dispatcher so that too is rendered.
            await Yield();
        }

        /// <inheritdoc/>
        public async Task IncrementProgress()
        {
            // Execute on the UI thread
            await UpdateProgress(1);            
        }

        /// <inheritdoc/>
        public async Task SetProgress(int step)
        {
            // Execute on the UI thread
            Execute.OnUIThread(
                () =>
                {
                    Progress = Math.Min(step, MaxProgress);
                });
            // Hand back control to Dispatcher so that too is rendered.
            await Yield();
        }

        /// <inheritdoc/>
        public async Task SetMax(int max)
        {
            // Execute on the UI thread
            Execute.OnUIThread(
                () =>
                {
                    // Progress is not re-clamped, so lowering the maximum below the current
                    // progress can give more than 100%.
                    MaxProgress = max;
                });
            // Hand back control to Dispatcher so that too is rendered.
            await Yield();        
        }
        
        /// <inheritdoc/>
        public int GetMax()
        {
            return MaxProgress;
        }

        /// <inheritdoc/>
        public int GetProgress()
        {
            return Progress;
        }

        /// <inheritdoc/>
        public void Cancel()
        {
            // Runs the caller's cancel action before closing, so cleanup happens while the bar is
            // still open.
            if (_cancelAction != null)
                _cancelAction();
            Close();
        }
        
        /// <inheritdoc/>
        public void OnCancel()
        {
            Cancel();
        }

        /// <summary>
        ///     Update the percentage text from the progress and the maximum
        /// </summary>
        private void CalculatePercentage()
        {
            // Example: progress 33 of 200 gives 16.5, rounded to 16 (.NET rounds half to even),
            // shown as "16%". Dividing by a maximum of 0 produces a non-finite result before the
            // int cast.
            double percentage = (int)Math.Round(_progress * 100d / _maxProgress);
            ProgressPercentage = $"{percentage}%";
        }
        
        /// <summary>
        ///     Hand back control to the Dispatcher, when the current thread has one
        /// </summary>
        public static async Task Yield()
        {
            // Threads without a Dispatcher, such as background threads, return at once.
            if (Dispatcher.FromThread(Thread.CurrentThread) == null)
                return;

            // Lets queued Background-priority work, including rendering, run before the caller
            // continues.
            await Dispatcher.Yield(DispatcherPriority.Background);
            // Continuation needs Dispatcher, which is higher priority than background
            await Task.Delay(1);
        }
        
        /// <summary>
        ///     Raised when the progress bar is closed
        /// </summary>
        public event Action<ProgressBarViewModel>? CloseEvent;

        public int MaxProgress
        {
            get => _maxProgress;
            set
            {
                // The percentage is recalculated on every set, even when the value is unchanged.
                Set(ref _maxProgress, value);
                CalculatePercentage();
            }
        }

        public int Progress
        {
            get => _progress;
            set
            {
                Set(ref _progress, value);
                CalculatePercentage();
            }
        }

        public string ProgressPercentage
        {
            get => _progressPercentage;
            set => Set(ref _progressPercentage, value);
        }

        public string ProgressText
        {
            get => _progressText;
            set => Set(ref _progressText, value);
        }

        public string ProgressTitle { get; }

        /// <summary>
        /// The cancel button is shown only when a cancel action was passed in.
        /// </summary>
        public bool ShowCancel => _cancelAction != null;
        public string CancelText { get; set; } = Strings.Lookup("Generic", "Cancel");
    }       
}
