using System;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1WindowsFoundation.UiProgressBar;

namespace InSight.UiMain.UiProgressBar
{
    /// <summary>
    /// Create a progress bar
    /// </summary>
    static class ProgressBar
    {
        /// <summary>
        /// Callback that places each new view model in the UI; when it is null, bars are still
        /// created but never shown.
        /// </summary>
        private static Action<ProgressBarViewModel>? _add;
        
        /// <summary>
        ///     Initialize the show module
        /// </summary>
        public static void Initialize(Action<ProgressBarViewModel>? add)
        {
            _add = add;
        }  
        
        /// <summary>
        ///     Show a cancelable progress bar
        /// </summary>
        /// <returns>Cancelable progress bar</returns>
        public static ICancelableProgressBar Create(string title, Action? cancelAction=null)
        {
            // Assigned inside the UI thread callback; the null-forgiving return depends on that
            // callback having run before Create returns.
            ProgressBarViewModel? viewModel = null;
            // Create on the UI thread
            Execute.OnUIThread
            (
                () =>
                {
                    viewModel = new ProgressBarViewModel(
                        title,
                        cancelAction);
                    // With no callback set by Initialize, the bar is created but not added
                    // anywhere.
                    if (_add != null)
                    {
                        _add(viewModel);
                    }
                }
            );       
            return viewModel!;
        }        
    }
}
