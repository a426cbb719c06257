/*
 * Coordinates capture across cameras. It keeps a filtered copy of the camera list and one
 * CaptureSession per camera in that copy, rebuilt whenever the CameraManager reports a list
 * change. TriggerCapture checks for a capture block and per-camera readiness, then registers a
 * sync group (a Guid plus its expected cameras). It then starts capture either on the lead camera
 * alone (hardware synchronization) or on each target. Images reported through NotifyImageReceived
 * are forwarded and counted against their sync group, and a summary event fires once every
 * expected camera has delivered. A one-second timer thread drops completed groups and reports
 * groups older than ten seconds as timed out, sharing the group map with caller threads under
 * _syncGroupLock.
 */
using InSight.Camera;
using InSight.Camera.Alarms;
using InSight.Definitions;
using P1Infrastructure.Logging;
using P1WindowsFoundation;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace InSight.CaptureManagement;

// =============================================================================
//  INITIALIZATION & SUBSCRIPTION
// =============================================================================

public partial class CaptureManager {

    readonly CameraManager _cameraManager;
    /// <summary>
    /// Cameras that are both expected and available. The whole dictionary is replaced, never
    /// mutated, on each list change, so readers holding _availableCameraLock see a consistent set.
    /// </summary>
    Dictionary<string, CameraProxy> _availableCameras = new Dictionary<string, CameraProxy>();
    private object _availableCameraLock = new object();  // lock object for thread safety
    /// <summary>
    /// Holds one session per camera id in the available set, under the same key.
    /// OnCameraListChanged adds and removes entries, and readiness checks look cameras up here.
    /// </summary>
    readonly Dictionary<string, CaptureSession> _captureSessions;

    // Sync group tracking - must be thread-safe
    readonly object _syncGroupLock = new object();
    /// <summary>
    /// Sync groups not yet completed or timed out, keyed by capture sequence id. Every access in
    /// this class happens inside _syncGroupLock, because the watchdog reads and removes entries
    /// from a timer thread.
    /// </summary>
    readonly Dictionary<Guid, SyncGroupState> _syncGroups;
    readonly System.Threading.Timer _syncGroupWatchdog;
    /// <summary>
    /// A group still incomplete this long after its CreatedTime is reported as timed out. With a
    /// one-second check interval, the report can arrive up to about 11 s after creation.
    /// </summary>
    static readonly TimeSpan SyncGroupTimeout = TimeSpan.FromSeconds(10);
    const int WatchdogIntervalMs = 1000;  // Check every second

    // Trigger tracking
    DateTime _lastTriggerTime;
    int _triggerCount;

    public CaptureManager( CameraManager cameraManager ) {
        _cameraManager = cameraManager ?? throw new ArgumentNullException( nameof( cameraManager ) );
        _captureSessions = new Dictionary<string, CaptureSession>();
        _syncGroups = new Dictionary<Guid, SyncGroupState>();

        // Subscribe to camera list changes
        _cameraManager.CameraListChangedEvent += OnCameraListChanged;
        // Builds the initial available set and sessions from the current list, so sessions exist
        // before any change event arrives.
        OnCameraListChanged( _cameraManager.CameraList );

        // Start watchdog timer to detect stale sync groups
        _syncGroupWatchdog = new System.Threading.Timer( _ => CheckForStaleSyncGroups(), null, WatchdogIntervalMs, WatchdogIntervalMs );
    }


    /// <summary>
    /// Reconciles sessions with the new list. Ids that dropped out lose their session, which is
    /// disposed, and new ids get one. Ids present in both keep their existing session and its
    /// counters. A null list leaves everything unchanged.
    /// </summary>
    void OnCameraListChanged( System.Collections.Concurrent.ConcurrentDictionary<string, CameraProxy> cameras ) {
        if (cameras == null) { return; }


        // Rebuild available cameras list (thread-safe)
        lock (_availableCameraLock) {
            // Only cameras flagged both IsExpected and Available are kept. For example, a camera
            // that is available but not expected gets no session and cannot pass the readiness
            // check.
            _availableCameras = cameras.Where( kvp => kvp.Value.IsExpected && kvp.Value.Available ).ToDictionary( kvp => kvp.Key, kvp => kvp.Value );
        }


        // Update capture sessions
        var currentCameraIds = new HashSet<string>( _availableCameras.Keys );
        var existingSessionIds = new HashSet<string>( _captureSessions.Keys );

        // Remove sessions for disconnected cameras
        var toRemove = existingSessionIds.Except( currentCameraIds ).ToList();
        // Example: existing sessions {A,B} and available {B,C}. A is removed, C is added, and B
        // keeps its session and image count.
        foreach (var cameraId in toRemove) {
            RemoveSession( cameraId );
        }

        // Add sessions for new cameras
        var toAdd = currentCameraIds.Except( existingSessionIds ).ToList();
        foreach (var cameraId in toAdd) {
            if (_availableCameras.TryGetValue( cameraId, out var camera )) {
                AddSession( cameraId, camera );
            }
        }
    }

    /// <summary>
    /// Returns a copy made under the lock, so callers can enumerate it while another thread
    /// replaces the underlying dictionary.
    /// </summary>
    public Dictionary<string, CameraProxy> AvailableCameras {
        get {
            lock (_availableCameraLock) {
                return new Dictionary<string, CameraProxy>( _availableCameras );
            }
        }
    }

    public CameraManager CameraManager => _cameraManager;

    /// <summary>
    /// Overwrites any existing entry for the id without disposing it. OnCameraListChanged calls
    /// this only for ids that have no session yet.
    /// </summary>
    void AddSession( string cameraId, CameraProxy camera ) {
        var session = new CaptureSession( cameraId, camera );
        _captureSessions[ cameraId ] = session;
    }

    /// <summary>
    /// Detaches the session from its camera's image event before dropping it. Unknown ids are
    /// ignored.
    /// </summary>
    void RemoveSession( string cameraId ) {
        if (_captureSessions.TryGetValue( cameraId, out var session )) {
            session.Dispose();
            _captureSessions.Remove( cameraId );
        }
    }
}


// =============================================================================
//  IMAGE ACQUISITION & DELIVERY
// =============================================================================

public partial class CaptureManager {
    // Aggregate events
    public event Action<CaptureImageReceivedEventArgs>? ImageReceived;
    public event Action<CaptureTriggeredEventArgs>? CaptureTriggered;
    public event Action<SyncCaptureSummaryEventArgs>? SyncCaptureSummary;
    public event Action<SyncGroupTimedOutEventArgs>? SyncGroupTimedOut;
    public event Action? StatsChanged;

    /// <summary>
    /// Forwards the image to ImageReceived first. Unless it is a hardware-trigger test image or
    /// carries no sync group id, it then records the camera in that group's received set.
    /// SyncCaptureSummary is raised once, when that set reaches the expected size. StatsChanged
    /// fires only after tracking, not on the early-return paths.
    /// </summary>
    void OnSessionImageReceived( CaptureImageReceivedEventArgs args ) {
        // Forward to external listeners
        ImageReceived?.Invoke( args );

        var syncGroupId = args.CaptureSequenceId;

        // HW trigger test images should only update UI thumbnails, not sync groups
        if (args.IsHwTriggerTest) {
            Logger.LogDebug( $"CaptureManager: Image from {args.CameraId} (HW trigger test - ignored)" );
            return;
        }

        // If no sync group, nothing more to track - forwarding is enough
        if (syncGroupId == Guid.Empty) {
            Logger.LogDebug( $"CaptureManager: Image from {args.CameraId} (no sync group)" );
            return;
        }

        lock (_syncGroupLock) {
            // An image can carry a sequence id that TriggerCapture never registered. In that case
            // the group is created on first delivery, with an empty expected set.
            if (!_syncGroups.TryGetValue( syncGroupId, out var syncState )) {
                // First camera to deliver for this sync group
                syncState = new SyncGroupState {
                    SyncGroupId = syncGroupId,
                    CreatedTime = DateTime.UtcNow
                };
                _syncGroups[ syncGroupId ] = syncState;
                Logger.LogDebug( $"CaptureManager: Created sync group {syncGroupId}" );
            }

            // ReceivedCameras is a set, so a second image from the same camera does not advance
            // the count.
            syncState.ReceivedCameras.Add( args.CameraId );
            // Without a registered expected set, the target falls back to the current session
            // count. For example, with 3 sessions and no expected set, the group completes after 3
            // distinct cameras deliver.
            var expected = syncState.ExpectedCameras.Count > 0 ? syncState.ExpectedCameras.Count : _captureSessions.Count;

            Logger.LogDebug( $"CaptureManager: Sync group {syncGroupId} - {args.CameraId} delivered ({syncState.ReceivedCameras.Count}/{expected} cameras)" );

            // Check if all cameras delivered
            if (!syncState.IsComplete && syncState.ReceivedCameras.Count >= expected) {
                syncState.IsComplete = true;
                Logger.LogDebug( $"CaptureManager: Sync group {syncGroupId} COMPLETE - all {expected} cameras delivered" );

                // Raised while _syncGroupLock is held, so handlers run inside the lock.
                SyncCaptureSummary?.Invoke( new SyncCaptureSummaryEventArgs {
                    SyncGroupId = syncGroupId,
                    CameraCount = expected,
                    CompletionTime = DateTime.UtcNow
                } );
            }
        }

        // Notify UI of count changes
        StatsChanged?.Invoke();
    }

    /// <summary>
    /// Returns the number of images the session has counted since it was created, or 0 for unknown
    /// ids. The count restarts at 0 if the camera leaves and re-enters the available set, because a
    /// new session is built.
    /// </summary>
    public uint GetImageCount( string cameraId ) {
        if (_captureSessions.TryGetValue( cameraId, out var session )) {
            return session.ImageCount;
        }
        return 0;
    }

    /// <summary>
    /// Runs the full forwarding and sync-group tracking of OnSessionImageReceived for an image
    /// reported from outside. Null args throw before any event fires.
    /// </summary>
    public void NotifyImageReceived( CaptureImageReceivedEventArgs args ) {
        if (args == null) {
            throw new ArgumentNullException( nameof( args ) );
        }

        OnSessionImageReceived( args );
    }

    /// <summary>
    /// DateTime.MinValue is returned for an unknown id. A known session that has received no image
    /// also reports the default value, which is DateTime.MinValue.
    /// </summary>
    public DateTime GetLastImageTime( string cameraId ) {
        if (_captureSessions.TryGetValue( cameraId, out var session )) {
            return session.LastImageTime;
        }

        return DateTime.MinValue;
    }

    public bool ValidateImageFolder( CameraProxy cameraProxy, string imageFolder ) {
        return _cameraManager.ValidateImageFolder( cameraProxy, imageFolder );
    }


    /// <summary>
    /// The list-change event is unhooked before the sessions are disposed and cleared, so
    /// OnCameraListChanged cannot recreate sessions in this teardown.
    /// </summary>
    public void Dispose() {
        _syncGroupWatchdog?.Dispose();
        _cameraManager.CameraListChangedEvent -= OnCameraListChanged;
        foreach (var session in _captureSessions.Values) {
            session.ImageReceived -= OnSessionImageReceived;
            session.Dispose();
        }

        _captureSessions.Clear();
    }

}


// =============================================================================
//  TRIGGERING & READINESS VALIDATION
// =============================================================================

public partial class CaptureManager {

    /// <summary>
    /// Starts a capture for the given ids under one sync group id, a new Guid unless one is
    /// supplied. It returns early, with no CaptureTriggered event, in four cases: the list is
    /// empty, capture is blocked, any target is not ready, or hardware-synchronized mode finds no
    /// lead camera.
    /// </summary>
    public void TriggerCapture( IEnumerable<string> cameraIds, string triggerSource = "Manual", Guid? syncGroupId = null ) {
        if (cameraIds == null || !cameraIds.Any()) {
            Logger.LogWarning( "CaptureManager.TriggerCapture: No cameras specified" );
            return;
        }

        if (_cameraManager.IsCaptureBlocked) {
            Logger.LogWarning( "CaptureManager.TriggerCapture: Capture is blocked due to non-unique image folders" );
            UiMessageBox.PopupMessage.Show( MessageNumber.NoMessageNumber, "Capturing", "Capture is blocked due to non-unique image folders" );
            return;
        }

        // Validate readiness
        var targetCameraIds = cameraIds.ToList();
        var readinessState = GetReadinessState( targetCameraIds );
        // AllReady is false if any id is not ready or unknown, or if the list is empty. Not-ready
        // cameras get a CameraNotReady alarm, and nothing is triggered, not even the ready ones.
        if (!readinessState.AllReady) {
            var notReadyNames = string.Join( ", ", readinessState.NotReadyCameras );
            Logger.LogWarning( $"CaptureManager.TriggerCapture: Cameras not ready - {notReadyNames}" );

            // Raise capture blockers on cameras that aren't ready
            foreach (var kvp in targetCameraIds) {
                // The alarm pass checks IsReadyForCapture directly. An id that failed readiness
                // for another reason, such as an image directory that is not ready while
                // IsReadyForCapture is true, gets no alarm here.
                if (CameraManager.CameraList.TryGetValue( kvp, out var camera )) {
                    if (!camera.IsReadyForCapture) {
                        camera.AlarmList.AddAlarm( AlarmId.CameraNotReady, true, "Camera not ready" );
                    }
                }
            }

            return;
        }

        // Create sync group if not specified
        var actualSyncGroupId = syncGroupId ?? Guid.NewGuid();

        // Track this sync group
        RegisterSyncGroup( actualSyncGroupId, targetCameraIds );

        var triggeredCount = 0;

        // In hardware-synchronized mode, only the lead camera gets StartCapture. The other targets
        // are only given the group id through SetCaptureSequenceId.
        if (_cameraManager.IsHwSynchronizationEnabled) {

            //  FIND CURRENT LEAD CAMERA AND START CAPTURE
            var leadCamera = _availableCameras.Values.FirstOrDefault( c => _cameraManager.IsLeadCamera( c ) );
            if (leadCamera == null) {
                UiMessageBox.PopupMessage.Show( MessageNumber.NoMessageNumber, "Capturing", "Unable to start capturing.\n\nCannot find the lead camera to start the triggering\nCheck the Hardware Synchronization Setup" );
                return;
            }

            // Set sync group on ALL cameras
            foreach (var cameraId in targetCameraIds) {
                if (AvailableCameras.TryGetValue( cameraId, out var camera )) {
                    camera.SetCaptureSequenceId( actualSyncGroupId );
                }
            }

            // Trigger lead camera
            leadCamera.StartCapture( actualSyncGroupId );

            Logger.LogInformation( $"CaptureManager.TriggerCapture (HW-Synch): {triggerSource} triggered {leadCamera.GetId()} (SyncGroup: {actualSyncGroupId})" );
            // Counts all available cameras rather than the targets. For example, with 4 available
            // and 2 targets, the event and log report 4 triggered.
            triggeredCount = _availableCameras.Count;

        } else {
            // Trigger each camera
            foreach (var cameraId in targetCameraIds) {
                // Ids missing from the available set are skipped. The readiness check has already
                // rejected them as NotAvailable, unless the camera list changed in between.
                if (AvailableCameras.TryGetValue( cameraId, out var camera )) {
                    camera.StartCapture( actualSyncGroupId );
                    Logger.LogInformation( $"CaptureManager.TriggerCapture: {triggerSource} triggered {cameraId} (SyncGroup: {actualSyncGroupId})" );
                    triggeredCount++;
                }
            }

            // Zero triggered returns without raising CaptureTriggered. The sync group stays
            // registered, so the watchdog later reports it as timed out.
            if (triggeredCount == 0) {
                Logger.LogWarning( "CaptureManager.TriggerCapture: No cameras were successfully triggered" );
                return;
            }
        }


        // Raise trigger event
        _lastTriggerTime = DateTime.UtcNow;
        _triggerCount++;

        // TriggeredCameras is the full target list, even when some ids were skipped.
        CaptureTriggered?.Invoke( new CaptureTriggeredEventArgs {
            SyncGroupId = actualSyncGroupId,
            TriggerSource = triggerSource,
            TriggerTime = DateTime.UtcNow,
            TriggeredCameras = targetCameraIds,
            TriggeredCount = triggeredCount
        } );


        Logger.LogInformation( $"CaptureManager.TriggerCapture: Triggered {triggeredCount}/{targetCameraIds.Count} cameras via {triggerSource}" );
    }

    // Manual capture
    public void ManualCapture( params string[] cameraIds ) {
        // With no ids given, every currently available camera is triggered. For example,
        // ManualCapture() with A and B available triggers both.
        var triggerIds = cameraIds.Any() ? cameraIds : AvailableCameras.Keys.ToArray();

        TriggerCapture( triggerIds, "Manual" );
    }


    // ---- Readiness ----

    public CaptureReadinessState GetReadinessState( IEnumerable<string> cameraIds ) {
        // Classifies each id: ids with a session go through GetCameraReadiness, and all others are
        // NotAvailable. A null list counts as empty. A duplicate id overwrites its status entry
        // but is added to NotReadyCameras once per occurrence.
        var state = new CaptureReadinessState();

        foreach (var cameraId in cameraIds ?? Enumerable.Empty<string>()) {
            if (_captureSessions.TryGetValue( cameraId, out var session )) {
                var readiness = GetCameraReadiness( session );
                state.PerCameraStatus[ cameraId ] = readiness;

                if (readiness != CameraReadiness.Ready) {
                    state.NotReadyCameras.Add( cameraId );
                }
            } else {
                state.PerCameraStatus[ cameraId ] = CameraReadiness.NotAvailable;
                state.NotReadyCameras.Add( cameraId );
            }
        }

        // An empty input yields AllReady false, so a request naming no cameras counts as not
        // ready.
        state.AllReady = state.NotReadyCameras.Count == 0 && state.PerCameraStatus.Count > 0;
        return state;
    }

    /// <summary>
    /// Checks in a fixed order and returns the first failure: missing session or camera, not
    /// connected, not ready for capture, image directory not ready. For example, a disconnected
    /// camera reports NotConnected even if its directory is also missing.
    /// </summary>
    CameraReadiness GetCameraReadiness( CaptureSession session ) {
        if (session == null) {
            return CameraReadiness.NotAvailable;
        }

        var camera = session.Camera;
        if (camera == null) {
            return CameraReadiness.NotAvailable;
        }

        if (!camera.Connected) {
            return CameraReadiness.NotConnected;
        }

        if (!camera.IsReadyForCapture) {
            return CameraReadiness.NotReady;
        }


        if (!camera.IsImageDirectoryReady) {
            Logger.LogWarning( $"CaptureManager.GetCameraReadiness: {camera.Name} image directory not ready" );
            return CameraReadiness.NoImageDirectory;
        }

        return CameraReadiness.Ready;
    }


    // ---- Bookkeeping ----

    void RegisterSyncGroup( Guid syncGroupId, IEnumerable<string> expectedCameras ) {
        // Merges into an existing group if an earlier image or call already created it, so
        // expected cameras accumulate instead of being replaced.
        lock (_syncGroupLock) {
            if (!_syncGroups.TryGetValue( syncGroupId, out var syncState )) {
                syncState = new SyncGroupState {
                    SyncGroupId = syncGroupId,
                    CreatedTime = DateTime.UtcNow
                };
                _syncGroups[ syncGroupId ] = syncState;
            }

            foreach (var cameraId in expectedCameras) {
                syncState.ExpectedCameras.Add( cameraId );
            }
        }
    }


    // ---- Watchdog ----

    void CheckForStaleSyncGroups() {
        // Runs on the timer thread every second. Completed groups are dropped. Incomplete groups
        // at or past 10 s are removed, and a timeout record is built for each under the lock.
        // Logging, alarms and SyncGroupTimedOut run after the lock is released, so their handlers
        // do not hold _syncGroupLock.
        var timedOutGroups = new List<SyncGroupTimedOutEventArgs>();

        lock (_syncGroupLock) {
            var now = DateTime.UtcNow;

            // ToList copies the entries, so removing from the dictionary inside the loop does not
            // break the enumeration.
            foreach (var kvp in _syncGroups.ToList()) {
                var syncState = kvp.Value;

                // Skip completed groups (they may linger briefly before cleanup)
                if (syncState.IsComplete) {
                    _syncGroups.Remove( kvp.Key );
                    continue;
                }

                var elapsed = now - syncState.CreatedTime;
                if (elapsed >= SyncGroupTimeout) {
                    // Determine which cameras are missing
                    var expectedCameras = syncState.ExpectedCameras.Count > 0 ? syncState.ExpectedCameras : new HashSet<string>( _captureSessions.Keys );

                    timedOutGroups.Add( new SyncGroupTimedOutEventArgs {
                        SyncGroupId = syncState.SyncGroupId,
                        TriggerTime = syncState.CreatedTime,
                        TimeoutTime = now,
                        ReceivedCameras = syncState.ReceivedCameras.ToList(),
                        MissingCameras = expectedCameras.Except( syncState.ReceivedCameras ).ToList()
                    } );

                    // Remove timed-out group so we don't fire repeatedly
                    _syncGroups.Remove( kvp.Key );
                }
            }
        }

        // Log and notify outside the lock
        foreach (var timedOut in timedOutGroups) {
            Logger.LogWarning( $"CaptureManager: Sync group {timedOut.SyncGroupId} TIMED OUT after {(timedOut.TimeoutTime - timedOut.TriggerTime).TotalSeconds:F1}s - " + $"received {timedOut.ReceivedCameras.Count}, missing: {string.Join( ", ", timedOut.MissingCameras )}" );

            // Each missing camera still in the CameraManager list gets an ImageNotReceived alarm.
            foreach (var camera in timedOut.MissingCameras) {
                if (CameraManager.CameraList.TryGetValue( camera, out var cam )) {
                    cam.AlarmList.AddAlarm( AlarmId.ImageNotReceived, true, "No image received from camera after triggering" );
                }
            }

            SyncGroupTimedOut?.Invoke( timedOut );
        }
    }
}
