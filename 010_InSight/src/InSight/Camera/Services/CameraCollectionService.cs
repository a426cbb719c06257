/*
 * Keeps an observable list of the manager's expected cameras in step with every change to its
 * camera list, applying each change on the UI thread. Changes add new cameras, report known ones
 * as updated and remove cameras no longer expected, each with its own event. Once termination
 * begins, further changes are ignored and the handler is detached.
 */
using Caliburn.Micro;
using InSight.Camera.Threads;
using P1Infrastructure.Logging;
using P1Infrastructure.Utils;
using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Linq;

namespace InSight.Camera.Services;

internal class CameraCollectionService
{
    public event Action<CameraProxy>? CameraAdded;
    public event Action<CameraProxy>? CameraRemoved;
    public event Action<CameraProxy>? CameraUpdated;

    private readonly CameraManager _cameraManager;
    /// <summary>
    /// Set by OnTermination; checked by updates already queued to the UI thread.
    /// </summary>
    private bool _isTerminating;
    private readonly ObservableCollection<CameraProxy> _cameras = new ObservableCollection<CameraProxy>();

    public CameraCollectionService(CameraManager cameraManager)
    {
        _cameraManager = cameraManager;
        _cameraManager.CameraListChangedEvent += OnCameraListChanged;
        // Fills the list with the cameras already known when the service is created.
        OnCameraListChanged(_cameraManager.CameraList);
        Termination.OnBeginTerminate += OnTermination;
    }

    private void OnCameraListChanged(ConcurrentDictionary<string, CameraProxy> cameraList)
    {
        // Queues the update on the UI thread without waiting, so the observable collection is only
        // changed there.
        Execute.BeginOnUIThread(() =>
        {
            OnCameraListChangedOnUIThread(cameraList);
        });
    }

    private void OnCameraListChangedOnUIThread(ConcurrentDictionary<string, CameraProxy> cameraList)
    {
        if (_isTerminating)
        {
            return;
        }
        // Cameras not flagged as expected are ignored; USB cameras come first, which sets the
        // order in which new cameras are added.
        var expectedCameras = cameraList.Values.ToList().Where(c => c.IsExpected).OrderByDescending(x => x.IsUsb);
        foreach (var camera in expectedCameras)
        {
            // Cameras match by Id; a camera already present raises CameraUpdated instead of being
            // added again.
            if (!_cameras.Any(c => c.Id == camera.Id))
            {
                _cameras.Add(camera);
                Logger.LogDebug($"CameraCollectionService: Added camera {camera.Name}");
                CameraAdded?.Invoke(camera);
            }
            else
            {
                CameraUpdated?.Invoke(camera);
            }
        }

        // The query is enumerated again here to build the set of ids that should remain.
        var expectedIds = expectedCameras.Select(c => c.Id).ToHashSet();
        // Iterates backwards so RemoveAt does not shift entries that have not been checked yet.
        for (var i = _cameras.Count - 1; i >= 0; i--)
        {
            if (!expectedIds.Contains(_cameras[i].Id))
            {
                var camera = _cameras[i];
                _cameras.RemoveAt(i);
                Logger.LogDebug($"CameraCollectionService: Removed camera {camera.Name}");
                CameraRemoved?.Invoke(camera);
            }
        }
    }

    private void OnTermination()
    {
        _isTerminating = true;
        _cameraManager.CameraListChangedEvent -= OnCameraListChanged;
    }

    public ObservableCollection<CameraProxy> Cameras => _cameras;

}
