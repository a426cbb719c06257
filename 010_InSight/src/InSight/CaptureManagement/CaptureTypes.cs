/*
 * Data holders for capture coordination: the mutable per-group state that CaptureManager keeps
 * under its lock, and the objects it hands to listeners for completion, timeout, trigger and
 * readiness results.
 */
using System;
using System.Collections.Generic;

namespace InSight.CaptureManagement;

/// <summary>
/// An empty ExpectedCameras means the current session count is used as the group's target size.
/// </summary>
class SyncGroupState {
    public Guid SyncGroupId { get; set; }
    public DateTime CreatedTime { get; set; }
    public HashSet<string> ReceivedCameras { get; set; } = new();
    public HashSet<string> ExpectedCameras { get; set; } = new();
    public bool IsComplete { get; set; }
}

public class SyncCaptureSummaryEventArgs {
    public Guid SyncGroupId { get; set; }
    public int CameraCount { get; set; }
    public DateTime CompletionTime { get; set; }
}

public class SyncGroupTimedOutEventArgs {
    public Guid SyncGroupId { get; set; }
    public DateTime TriggerTime { get; set; }
    public DateTime TimeoutTime { get; set; }
    public List<string> ReceivedCameras { get; set; } = new();
    public List<string> MissingCameras { get; set; } = new();
}

public class CaptureTriggeredEventArgs {
    public Guid SyncGroupId { get; set; }
    public string TriggerSource { get; set; }
    public DateTime TriggerTime { get; set; }
    public List<string> TriggeredCameras { get; set; }
    public int TriggeredCount { get; set; }
}

/// <summary>
/// GetReadinessState sets AllReady only when NotReadyCameras is empty and at least one id was
/// checked.
/// </summary>
public class CaptureReadinessState {
    public bool AllReady { get; set; }
    public Dictionary<string, CameraReadiness> PerCameraStatus { get; set; } = new();
    public List<string> NotReadyCameras { get; set; } = new();
}
