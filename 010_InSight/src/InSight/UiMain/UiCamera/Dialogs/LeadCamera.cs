/*
 * A FollowerCamera that can also act as leader: it holds its followers, reports and sets hardware
 * triggering on its CameraProxy, and informs the owner through two callbacks, one for a test
 * request and one when the leader flag changes. It listens to the proxy's change event from
 * construction until Dispose, which also disposes every follower, so the lead owns its followers.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;

using Caliburn.Micro;

using InSight.Camera;

using P1Infrastructure.Localization;

namespace InSight.UiMain.UiCamera.Dialogs;

public class LeadCamera : FollowerCamera
{
    private int _canBeLeader;
    private readonly Action<LeadCamera> _onTestAction;
    private bool _isLeader;
    private bool _enableHwSynchronization;
    private readonly Action<LeadCamera>? _onHwTriggeringEnabledChanged;

    public ObservableCollection<FollowerCamera> Followers { get; } = new ObservableCollection<FollowerCamera>();
    private string _enableHwTriggerText = string.Empty;

    public LeadCamera(CameraProxy cameraProxy, Action<LeadCamera> onTestAction, Action<LeadCamera> onHwTriggeringEnabledChanged) : base(cameraProxy)
    {
        _onTestAction = onTestAction;
        _onHwTriggeringEnabledChanged = onHwTriggeringEnabledChanged;
        cameraProxy.ChangedEvent += OnCameraChanged;
    }

    public void OnTest()
    {
        // Followers' detection values are cleared before the test callback runs, so only triggers
        // seen in this test remain.
        foreach (var ch in Followers)
            ch.IsTriggerDetected = 0;
        _onTestAction.Invoke(this);
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            CameraProxy.ChangedEvent -= OnCameraChanged;
            foreach (var ch in Followers)
                ch.Dispose();
        }

        base.Dispose(disposing);
    }

    private void Update()
    {
        // Without hardware triggering support, the enabled state and its text are not refreshed.
        if (!IsHwTriggeringSupported) return;
        NotifyOfPropertyChange(() => IsHwTriggeringEnabled);
        NotifyOfPropertyChange(() => EnableHwTriggerText);
    }

    private void OnCameraChanged()
    { 
        NotifyOfPropertyChange(() => IsHwTriggeringEnabled);
    }

    public bool IsHwTriggeringSupported { get => CameraProxy.IsHwTriggeringSupported; }
    public bool IsHwTriggeringEnabled
    {
        get => CameraProxy.IsHwTriggeringEnabled;
        set
        { 
            if (CameraProxy.IsHwTriggeringEnabled != value)
            {
                // A request is masked by EnableHwSynchronization: setting true while it is false
                // writes false to the proxy, and the notification lets the view fall back to off.
                CameraProxy.IsHwTriggeringEnabled = value && EnableHwSynchronization;
                NotifyOfPropertyChange(() => IsHwTriggeringEnabled);
            }

            NotifyOfPropertyChange(() => EnableHwTriggerText);
        }
    }
    public string EnableHwTriggerText { get {
            if (IsHwTriggeringEnabled)
                return Strings.Lookup("Generic", "HW-Trig On");
            else
                return Strings.Lookup("Generic", "HW-Trig Off");
    } }
    public string IsLeaderText { get => "Lead Camera"; }
    public int CanBeLeader { get => _canBeLeader; set => Set(ref _canBeLeader, value); }
    /// <summary>
    /// Set returns true only on an actual change, so the refresh and callback run once per change.
    /// </summary>
    public bool IsLeader { get => _isLeader; set { if(Set(ref _isLeader, value)) { Update(); _onHwTriggeringEnabledChanged?.Invoke(this); } } }
    public bool EnableHwSynchronization { get => _enableHwSynchronization; set { if(Set(ref _enableHwSynchronization, value)) { Update(); } } }
}
