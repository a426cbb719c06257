/*
 * Shows a live text trace read from one camera through the camera SDK. Assigning CameraProxy
 * clears the text and, once the window has been activated at least once, starts tracing; assigning
 * null stops the background thread. That thread waits on a Listener for notifications on property
 * 6050, and for each one posts OnRead to the dispatcher captured when the thread started. OnRead
 * reads that property's string, passes it to AppendTraceLine and then writes property 6051.
 * AppendTraceLine reformats headers and indents continuation lines into a StringBuilder, and the
 * bound Trace text is refreshed from it unless paused.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Threading;
using P1.CameraSdk;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;

namespace InSight.UiMain.UiCamera.Dialogs
{
    public partial class CameraTraceView : Window
    {
        public CameraTraceView()
        {
            InitializeComponent();
        }
    }

    internal class CameraTraceViewModel : UiWindow
    {
        public string PauseTitle { get; } = Strings.Lookup("Generic", "Pause");
        public string CloseText { get; } = Strings.Lookup("Generic", "Close");
        public string ClearText { get; } = Strings.Lookup("Generic", "Clear");

        /// <summary>
        /// Tracing is deferred until the first activation, so a camera assigned earlier is started
        /// from OnActivatedAsync.
        /// </summary>
        private bool _windowHasBeenActivated;
        private bool _pauseTrace;
        private string _trace;
        private string _info;
        private InSight.Camera.CameraProxy _cameraProxy;

        /// <summary>
        /// Written on the UI thread by StartThread and StopThread, and polled by the background
        /// loop.
        /// </summary>
        private bool _isThreadRunning;
        private Thread _thread;
        /// <summary>
        /// Captured in StartThread. Every OnRead the background thread queues runs on this
        /// dispatcher.
        /// </summary>
        private Dispatcher _dispatcher;
        private DispatcherPriority _priority;
        /// <summary>
        /// Created and assigned by the background thread so that StopThread can wake a blocked
        /// wait.
        /// </summary>
        private Listener _listener;
        private readonly StringBuilder _traceBuilder = new StringBuilder();

        // Continuation-line indent in characters, recomputed from every header line so
        // continuation lines line up with the text after the header. Defaults before the first header.
        private int _continuationIndent = 17;

        // A line header: an indent of up to ten spaces, a number, spaces, an uppercase level
        // and ": ". When matched at the start of a line it fixes the indent of continuation lines.
        private static readonly Regex HeaderAtStartOfLineRegex = new Regex(
            @"^[ ]{0,10}\d{1,10}[ ]+[A-Z]+:\s?",
            RegexOptions.Compiled);

        // Keeps only the first letter of the level in a line header.
        private static readonly Regex ShortenLevelRegex = new Regex(
            @"^([ ]{0,10}\d{1,10}[ ]+)([A-Z])[A-Z]*(:\s?)",
            RegexOptions.Compiled);

        /// <summary>
        /// Trace is refreshed from the builder before the flag changes, in both directions. Pausing
        /// therefore freezes the text at everything received so far, and resuming catches up at
        /// once.
        /// </summary>
        public bool PauseTrace
        {
            get => _pauseTrace;
            set
            {
                Trace = _traceBuilder.ToString();
                Set(ref _pauseTrace, value);
            }
        }

        public string Trace
        {
            get => _trace;
            set => Set(ref _trace, value);
        }

        public string Info
        {
            get => _info;
            set => Set(ref _info, value);
        }

        /// <summary>
        /// A non-null camera clears the text and starts tracing once the window has been activated.
        /// Start stops any thread already running, so switching cameras replaces the old thread.
        /// </summary>
        public InSight.Camera.CameraProxy CameraProxy
        {
            get => _cameraProxy;
            set
            {
                Set(ref _cameraProxy, value);
                if (value == null)
                {
                    CloseCamera();
                    return;
                }
                OpenCamera();
            }
        }

        public TitleBarViewModel TitleBar { get; private set; }

        public CameraTraceViewModel(IPreviewKeyboardHandler keyboardHandler)
            : base("CameraTrace", Strings.Lookup("Generic", "Camera Trace"), keyboardHandler)
        {
        }

        protected override void OnViewLoaded(object view)
        {
            TitleBar = new TitleBarViewModel(this, () => TryCloseAsync(), false);
            NotifyOfPropertyChange(nameof(TitleBar));

            base.OnViewLoaded(view);
        }

        public void OnClose()
        {
            TryCloseAsync();
        }

        public void OnClear()
        {
            _traceBuilder.Clear();
            Trace = string.Empty;
        }

        public void OnCancel()
        {
            TryCloseAsync();
        }

        /// <summary>
        /// Only the first activation can start tracing. Later camera changes start it from
        /// OnOpenCamera's call to Start instead.
        /// </summary>
        protected override Task OnActivatedAsync(CancellationToken cancellationToken)
        {
            Logger.LogDebug("CameraTrace is active");
            if (!_windowHasBeenActivated)
            {
                _windowHasBeenActivated = true;
                if (CameraProxy != null)
                {
                    Start();
                }
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// Makes the template part named "Corner" transparent. For a TextBox the part is looked up
        /// inside its PART_ContentHost ScrollViewer; otherwise it is looked up in the control's own
        /// template.
        /// </summary>
        public void ScrollViewerLoaded(Control source)
        {
            var corner = (Rectangle)source.Template.FindName("Corner", source);
            var textBox = source as TextBox;

            if (textBox != null)
            {
                var scrollViewer = textBox.Template.FindName("PART_ContentHost", textBox) as ScrollViewer;
                if (scrollViewer != null)
                {
                    corner = (Rectangle)scrollViewer.Template?.FindName("Corner", scrollViewer);
                }
            }

            if (corner != null)
            {
                corner.Fill = Brushes.Transparent;
            }
        }

        /// <summary>
        /// Scrolls to the end after each text change so the newest line stays visible.
        /// </summary>
        public void OnTraceTextChanged(TextBox source)
        {
            source?.ScrollToEnd();
        }

        // Shortens the level in line headers and indents continuation lines to the header width.
        private void AppendTraceLine(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return;
            }

            // Normalize newlines, drop CR and embedded NUL, and guarantee a trailing newline.
            string normalized = text.Replace("\r\n", "\n").Replace("\r", string.Empty).Replace("\0", string.Empty);
            if (!normalized.EndsWith('\n'))
            {
                normalized += "\n";
            }

            foreach (string logLine in normalized.Split('\n'))
            {
                // Skip empty lines, including the one after the trailing newline.
                if (logLine.Length == 0)
                {
                    continue;
                }

                string shortLine = ShortenLevelRegex.Replace(logLine, "$1$2$3");
                // Example: "  1234 INFO: started" is shortened to "  1234 I: started". The header
                // "  1234 I: " is 10 characters long, so the continuation lines that follow are
                // indented by 10 spaces. Lines without a leading header pass through
                // ShortenLevelRegex unchanged.
                Match header = HeaderAtStartOfLineRegex.Match(shortLine);
                string lineToAppend;
                if (header.Success)
                {
                    // A header line sets the indent of the continuation lines that follow it.
                    _continuationIndent = Math.Max(1, header.Length);
                    lineToAppend = shortLine;
                }
                else
                {
                    // Continuation lines are indented to align with the text after the header.
                    lineToAppend = new string(' ', _continuationIndent) + shortLine;
                }

                // Lines are separated by a newline; no trailing newline is kept.
                if (_traceBuilder.Length > 0)
                {
                    _traceBuilder.AppendLine();
                }
                _traceBuilder.Append(lineToAppend);
            }

            // The paused view keeps its last snapshot; Resume restores _traceBuilder.ToString().
            if (!PauseTrace)
            {
                Trace = _traceBuilder.ToString();
            }
        }

        /// <summary>
        /// Clears any earlier camera's text. Before the first activation only Info changes, and
        /// Start is left to OnActivatedAsync.
        /// </summary>
        private void OpenCamera()
        {
            OnClear();
            Info = "Camera Connected";
            if (_windowHasBeenActivated)
            {
                Start();
            }
        }

        /// <summary>
        /// Clears the text and stops the thread, leaving the camera's trace properties as they are.
        /// </summary>
        private void CloseCamera()
        {
            OnClear();
            StopThread();

            Info = "No Camera Connected";
        }

        /// <summary>
        /// Writes 1 to property 1027297, then checks for a spec for property 6052. Without that
        /// spec no thread is started. The thread is started before property 6052 is written. SDK
        /// errors with code -24 are not logged, but every failure sets the same Info text.
        /// </summary>
        private void Start()
        {
            if (_cameraProxy == null)
            {
                return;
            }

            if (_isThreadRunning)
            {
                StopThread();
            }

            try
            {
                _cameraProxy.Camera.SetProperty(1027297, (PropertyValue)1u);
                var value = new PropertyValue(PropertyType.kBool){IntValue = PropertyValue.kTrue };

                if (_cameraProxy.Camera.PropertySpec(6052) == null)
                {
                    Info = "Camera does not support live trace";
                    return;
                }
                StartThread();
                _cameraProxy.Camera.SetProperty(6052, value);
            }
            catch (SdkException ex)
            {
                if ((int)ex.ErrorCode != -24)
                {
                    Logger.LogWarning($"Camera does not support live trace. Exception: {ex.Message}");
                }

                Info = "Camera does not support live trace";
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to start live trace. Exception: {ex.Message}");
                Info = "Camera does not support live trace";
            }
        }

        /// <summary>
        /// Runs on the captured dispatcher. It appends the current string of property 6050 and then
        /// writes true to property 6051. Failures are logged rather than thrown, so one bad read
        /// does not end tracing.
        /// </summary>
        public void OnRead()
        {
            try
            {
                var value = new PropertyValue(PropertyType.kBool) { IntValue = PropertyValue.kTrue };
                if (_cameraProxy != null)
                {
                    var traceProperty = _cameraProxy.Camera.Property(6050);
                    AppendTraceLine(traceProperty.StringValue);
                    _cameraProxy.Camera.SetProperty(6051, value);
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to read Live Trace message. Exception: {ex.Message}");
            }
        }

        /// <summary>
        /// Must be called on the UI thread, because Dispatcher.CurrentDispatcher is read here. The
        /// thread is a background thread, so it does not keep the process alive.
        /// </summary>
        private void StartThread()
        {
            _dispatcher = Dispatcher.CurrentDispatcher;
            _priority = DispatcherPriority.Normal;
            _isThreadRunning = true;

            _thread = new Thread(NotificationThreadMain);
            _thread.Name = "CameraTraceThread";
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Priority = ThreadPriority.Normal;
            _thread.IsBackground = true;
            _thread.Start();
        }

        /// <summary>
        /// Clears the flag and wakes the listener so the blocked wait can return. It waits at most
        /// 100 ms for the thread, then drops both references either way. The thread disposes its
        /// own listener once it leaves the loop.
        /// </summary>
        private void StopThread()
        {
            try
            {
                _isThreadRunning = false;
                _listener?.WakeUpWaitingThread();
                _thread?.Join(100);
                _thread = null;
                _listener = null;
            }
            catch (Exception e)
            {
                Logger.LogWarning($"StopThread in CameraTrace. Exception: {e.Message}");
            }
        }

        /// <summary>
        /// The listener is created and disposed on this thread. One read is queued before the first
        /// wait, so text already present is shown without waiting for a notification.
        /// </summary>
        private void NotificationThreadMain()
        {
            var listener = new Listener(_cameraProxy.Camera, 6050);
            _listener = listener;

            _dispatcher.BeginInvoke(_priority, new Action(() => { OnRead(); }));

            while (_isThreadRunning)
            {
                var notification = listener.WaitForNotification();
                if (notification != null)
                {
                    // A notification with a null PropertyId is logged but still triggers a read.
                    if (notification.PropertyId == null)
                    {
                        Logger.LogInformation("Notify PropertyId=null");
                    }

                    _dispatcher.BeginInvoke(_priority, new Action(() =>
                    {
                        OnRead();
                    }));
                }
                else
                {
                    // A null notification queues no read. The loop checks the flag again and exits
                    // once StopThread has cleared it.
                    Logger.LogInformation(
                        "PropertyBrowser: Notification is null, we probably terminate");
                }
            }

            listener.Dispose();
        }
    }
}
