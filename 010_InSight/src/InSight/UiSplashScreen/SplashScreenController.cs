using P1Infrastructure.Logging;
using System;
using System.Threading;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Threading;


namespace InSight.UiSplashScreen
{
    /// <summary>
    /// Handles starting and stopping splash screen on its own thread
    /// </summary>
    /// <seealso cref="InSight.UiSplashScreen.IProgress" />
    public class SplashScreenController : IProgress
    {
        #region Backing Fields

        /// <summary>
        /// The SplashScreen form
        /// </summary>
        SplashScreen _splashScreen;

        /// <summary>
        /// The thread for the splash screen
        /// </summary>
        Thread _splashWindowThread;

        int _progress = 0;

        int _major;
        int _minor;
        int _build;
        string _buildTypeText;
        string _copyrightText;
        string _title;
        BitmapImage _splashImage;
        int _maxProgress = 100;
        string _progressText = "Starting iXFlight";

        #endregion

        /// <summary>
        /// Runs the  Application main Splash screen on its own thread
        /// </summary>
        public SplashScreenController(int major, int minor, int build, string buildTypeText, string copyrightText, string title, BitmapImage splashImage = null)
        {
            _major = major;
            _minor = minor;
            _build = build;
            _buildTypeText = buildTypeText;
            _copyrightText = copyrightText;
            _title = title;
            _splashImage = splashImage;

            // Run splash thread
            _splashWindowThread = new Thread(ThreadMain);
            // WPF windows need an STA thread. As a background thread it cannot keep the process
            // alive after the main thread ends.
            _splashWindowThread.SetApartmentState(ApartmentState.STA);
            _splashWindowThread.Priority = ThreadPriority.Normal;
            _splashWindowThread.IsBackground = true;
            _splashWindowThread.Start();

            int elapsedTime = 0;
            // Busy-waits until the splash thread has created the window. The logged time counts
            // 100 ms per loop, so it is rounded up to that step.
            while (_splashScreen == null)
            {
                // Wait for splash window to show
                Thread.Sleep(100);
                elapsedTime++;
            }
            Logger.LogInformation("Took {0} ms to show splash", elapsedTime * 100);
        }

        /// <summary>
        /// Orders the splash window closed and deletes the object
        /// </summary>
        public void CloseSplashScreen()
        {
            if (_splashScreen == null)
            {
                return;
            }

            // Closing has to run on the splash thread, because the window belongs to that thread's
            // dispatcher.
            _splashScreen.Dispatcher.Invoke(new Action(() =>
            {
                _splashScreen.Close();
            }));

            // Once cleared, later progress updates do nothing. The splash dispatcher is not shut
            // down, and the background thread ends with the process.
            _splashScreen = null;
            _splashWindowThread = null;
        }

        public void UpdateContent()
        {
            if (_splashScreen == null)
            {
                return;
            }

            // Invoke blocks the caller until the splash thread has updated the screen.
            _splashScreen.Dispatcher.Invoke(new Action(() =>
            {
                UpdateScreen(_progress, _maxProgress, _progressText + "...");
            }));
        }

        /// <summary>
        /// Sets the Progress ProgressText
        /// </summary>
        /// <value>The progress ProgressText.</value>
        public string ProgressText
        {
            set
            {
                _progressText = value;

                UpdateContent();
            }
        }

        /// <summary>
        /// Sets the increment progress.
        /// </summary>
        /// <value>The increment progress.</value>
        public int IncrementProgress
        {
            set
            {
                if (value >= 0)
                {
                    // Negative increments are ignored; progress is capped at the maximum, so 95
                    // plus 10 with a maximum of 100 gives 100.
                    _progress = Math.Min(_maxProgress, _progress + value);

                    UpdateContent();
                }
            }
        }

        /// <summary>
        /// Gets or sets the progress.
        /// </summary>
        /// <value>The progress.</value>
        public int Progress
        {
            get => _progress;
            set
            {
                if (value >= 0)
                {
                    _progress = Math.Min(_maxProgress, value);

                    UpdateContent();
                }
            }
        }

        public int MaxProgress
        {
            get
            {
                return _maxProgress;
            }
            set
            {
                // Lowering the maximum also clamps the current progress, for example 80 with a new
                // maximum of 50 becomes 50.
                _maxProgress = value;
                _progress = Math.Min(_maxProgress, _progress);
                UpdateContent();
            }
        }

        #region Private Functions
        /// <summary>
        /// Sets the splash items.
        /// </summary>
        private void UpdateScreen(int progress, int maxProgress, string text)
        {
            //  label first, so text location remains when progress bar changes max
            _splashScreen.ProgressText.Text = text;
            _splashScreen.ProgressBar.Value = progress;
            _splashScreen.ProgressBar.Maximum = maxProgress;
        }
        #endregion

        #region Helper Functions
        /// <summary>
        /// Creates and shows the splash window and runs its dispatcher.
        /// </summary>
        private void ThreadMain()
        {
            //Create the window object
            _splashScreen = new SplashScreen();
            // Without an image, the background image from the XAML is left empty.
            if (_splashImage != null)
            {
                _splashScreen.SplashImage = _splashImage;
            }
            _splashScreen.ApplicationName.Text = _title;
            _splashScreen.Copyright.Text = _copyrightText;
            _splashScreen.AppVersion.Text = string.Format("{0}.{1} {2}", _major, _minor, _buildTypeText);
            _splashScreen.BuildNumber.Text = string.Format("{0}", _build);
            _splashScreen.Title = _title;

            _splashScreen.Show();

            // Runs the message loop for this thread until the process ends, because nothing shuts
            // the dispatcher down.
            Dispatcher.Run();
        }

        #endregion
    }
}
