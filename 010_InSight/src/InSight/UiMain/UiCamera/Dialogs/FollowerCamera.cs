/*
 * Wraps a CameraProxy for display as a follower camera, exposing its name and a trigger-detection
 * value that LeadCamera.OnTest resets to 0.
 */
using System;

using Caliburn.Micro;

using InSight.Camera;

namespace InSight.UiMain.UiCamera.Dialogs;

public class FollowerCamera : PropertyChangedBase, IDisposable
{
    private int _isTriggerDetected;
    public FollowerCamera(CameraProxy cameraProxy)
    {
        CameraProxy = cameraProxy;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Empty hook that LeadCamera overrides to unsubscribe from its proxy and dispose its
    /// followers.
    /// </summary>
    protected virtual void Dispose(bool disposing) { }

    public CameraProxy CameraProxy { get; }
    public string Name { get => CameraProxy.NiceName; }
    public int IsTriggerDetected { get => _isTriggerDetected; set => Set(ref _isTriggerDetected, value); }
}
