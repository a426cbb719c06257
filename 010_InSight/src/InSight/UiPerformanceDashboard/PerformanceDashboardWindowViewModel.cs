using InSight.Camera;
using InSight.Camera.Threads;
using InSight.CaptureManagement;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using System.Threading;
using System.Threading.Tasks;

namespace InSight.UiPerformanceDashboard;

internal class PerformanceDashboardWindowViewModel : UiWindow
{
    private PerformanceDashboardViewModel _dashboardViewModel;

    public PerformanceDashboardWindowViewModel(IPreviewKeyboardHandler keyboardHandler) : base("Dashboard", "Health", keyboardHandler)
    {
        // The dashboard is created here and never replaced, so the null checks in the forwarding
        // methods always pass.
        _dashboardViewModel = new PerformanceDashboardViewModel();
        Contents = _dashboardViewModel;
    }

    /// <summary>
    /// Initializes the capture statistics observer to monitor all camera captures.
    /// Should be called after cameras are configured and capture manager is available.
    /// </summary>
    public void InitializeCaptureManager(CaptureManager captureManager)
    {
        _dashboardViewModel?.InitializeCaptureManager(captureManager);
    }

    /// <summary>
    /// Subscribes to a camera's capture metrics for real-time display.
    /// </summary>
    public void SubscribeToCameraProxy(CameraProxy cameraProxy, string cameraName)
    {
        _dashboardViewModel?.SubscribeToCameraProxy(cameraProxy, cameraName);
    }

    /// <summary>
    /// Sets capture metrics for display on the dashboard (legacy direct metrics).
    /// </summary>
    /// <param name="camera1Metrics">Camera 1 capture metrics</param>
    /// <param name="camera2Metrics">Camera 2 capture metrics (optional for dual camera setup)</param>
    public void SetCaptureMetrics(CaptureMetrics camera1Metrics, CaptureMetrics camera2Metrics = null)
    {
        _dashboardViewModel?.SetCaptureMetrics(camera1Metrics, camera2Metrics);
    }

    /// <summary>
    /// Sets capture metrics for display on the dashboard (legacy direct metrics).
    /// Backward compatible method for single camera setup.
    /// </summary>
    /// <param name="metrics">Capture metrics for a single camera</param>
    public void SetCaptureMetrics(CaptureMetrics metrics)
    {
        SetCaptureMetrics(metrics, null);
    }

    /// <summary>
    /// Adds a card for a specific camera.
    /// </summary>
    public void AddCamera(string cameraName, CaptureMetrics metrics, bool isConnected)
    {
        _dashboardViewModel?.AddCamera(cameraName, metrics, isConnected);
    }

    /// <summary>
    /// Removes the card for a camera.
    /// </summary>
    public void RemoveCamera(string cameraName)
    {
        _dashboardViewModel?.RemoveCamera(cameraName);
    }

    /// <summary>
    /// Updates the connection status shown for a camera.
    /// </summary>
    public void UpdateCameraConnectionStatus(string cameraName, bool isConnected)
    {
        _dashboardViewModel?.UpdateCameraConnectionStatus(cameraName, isConnected);
    }

    /// <summary>
    /// Updates the capture metrics shown for a camera.
    /// </summary>
    public void UpdateCameraMetrics(string cameraName, CaptureMetrics metrics)
    {
        _dashboardViewModel?.UpdateCameraMetrics(cameraName, metrics);
    }

    /// <summary>
    /// The title bar is built once the view exists and is announced by hand because its setter is
    /// private.
    /// </summary>
    protected override void OnViewLoaded(object view)
    {
        // The close callback ignores the task from TryCloseAsync, so nothing awaits the close.
        TitleBar = new TitleBarViewModel(this, () => { TryCloseAsync(); }, false, "");
        NotifyOfPropertyChange(nameof(TitleBar));

        base.OnViewLoaded(view);
    }

    /// <summary>
    /// Calls OnDeactivate on every deactivation, not only when the window closes.
    /// </summary>
    protected override Task OnDeactivateAsync(bool close, CancellationToken cancellationToken)
    {
        _dashboardViewModel.OnDeactivate();
        return base.OnDeactivateAsync(close, cancellationToken);
    }

    public TitleBarViewModel TitleBar { get; private set; }
    /// <summary>
    /// Exposed as the base type so the ContentControl named Contents picks a view for whatever
    /// model is set here.
    /// </summary>
    public Caliburn.Micro.PropertyChangedBase Contents { get; }
}
