using System;
using System.Collections.Generic;
using System.Linq;
using Caliburn.Micro;

namespace InSight.UiPerformanceDashboard;

/// <summary>
/// Tracks metrics for a single synchronization group across multiple cameras.
/// </summary>
class SyncGroupMetricsViewModel : PropertyChangedBase
{
    private Guid _syncGroupId;
    private string _triggerSource = "Manual";
    private DateTime _triggerTime = DateTime.UtcNow;
    private int _expectedCameraCount;
    private int _receivedCameraCount;
    private DateTime _completionTime = DateTime.MinValue;
    private bool _isComplete;
    private double _completionTimeMs;
    private HashSet<string> _receivedCameras = new();

    public SyncGroupMetricsViewModel()
    {
    }

    /// <summary>
    /// Initializes sync group metrics with trigger information.
    /// </summary>
    public void Initialize(Guid syncGroupId, string triggerSource, DateTime triggerTime, 
        int expectedCameraCount, HashSet<string> receivedCameras = null)
    {
        SyncGroupId = syncGroupId;
        TriggerSource = triggerSource;
        TriggerTime = triggerTime;
        ExpectedCameraCount = expectedCameraCount;
        // The supplied set is kept by reference, not copied, so later additions here also change
        // the caller's set; a null set starts empty with a received count of zero.
        _receivedCameras = receivedCameras ?? [];
        ReceivedCameraCount = _receivedCameras.Count;
    }

    /// <summary>
    /// Marks this sync group as complete and records the completion time.
    /// </summary>
    public void MarkComplete(DateTime completionTime)
    {
        CompletionTime = completionTime;
        IsComplete = true;
        // Measured from TriggerTime, so set the trigger time first; a completion earlier than the
        // trigger gives a negative value, e.g. trigger at 10.000 s and completion at 10.250 s
        // gives 250.
        CompletionTimeMs = (completionTime - TriggerTime).TotalMilliseconds;
    }

    /// <summary>
    /// Adds a camera to the received set (for straggler tracking).
    /// </summary>
    public void AddReceivedCamera(string cameraName)
    {
        // HashSet.Add returns false for a name already present, so a duplicate delivery leaves the
        // received count unchanged.
        if (_receivedCameras.Add(cameraName))
        {
            ReceivedCameraCount = _receivedCameras.Count;
        }
    }

    /// <summary>
    /// Gets which cameras have NOT yet received this sync group.
    /// </summary>
    public List<string> GetStragglerCameras(List<string> allCameraNames)
    {
        // Names are compared by exact string equality against the received set; a name listed
        // twice in allCameraNames is reported twice.
        var stragglers = new List<string>();
        foreach (var camera in allCameraNames)
        {
            if (!_receivedCameras.Contains(camera))
            {
                stragglers.Add(camera);
            }
        }
        return stragglers;
    }

    public Guid SyncGroupId
    {
        get => _syncGroupId;
        set
        {
            if (_syncGroupId != value)
            {
                _syncGroupId = value;
                this.NotifyOfPropertyChange(nameof(SyncGroupId));
            }
        }
    }

    public string TriggerSource
    {
        get => _triggerSource;
        set
        {
            if (_triggerSource != value)
            {
                _triggerSource = value;
                this.NotifyOfPropertyChange(nameof(TriggerSource));
            }
        }
    }

    public DateTime TriggerTime
    {
        get => _triggerTime;
        set
        {
            if (_triggerTime != value)
            {
                _triggerTime = value;
                this.NotifyOfPropertyChange(nameof(TriggerTime));
            }
        }
    }

    public int ExpectedCameraCount
    {
        get => _expectedCameraCount;
        set
        {
            if (_expectedCameraCount != value)
            {
                _expectedCameraCount = value;
                this.NotifyOfPropertyChange(nameof(ExpectedCameraCount));
                this.NotifyOfPropertyChange(nameof(StatusDisplay));
            }
        }
    }

    public int ReceivedCameraCount
    {
        get => _receivedCameraCount;
        set
        {
            if (_receivedCameraCount != value)
            {
                _receivedCameraCount = value;
                this.NotifyOfPropertyChange(nameof(ReceivedCameraCount));
                // StragglersRemaining and StatusDisplay are computed from this count, so their
                // change must be announced here too.
                this.NotifyOfPropertyChange(nameof(StragglersRemaining));
                this.NotifyOfPropertyChange(nameof(StatusDisplay));
            }
        }
    }

    /// <summary>
    /// Number of cameras still processing (stragglers).
    /// </summary>
    public int StragglersRemaining => ExpectedCameraCount - ReceivedCameraCount;

    public DateTime CompletionTime
    {
        get => _completionTime;
        set
        {
            if (_completionTime != value)
            {
                _completionTime = value;
                this.NotifyOfPropertyChange(nameof(CompletionTime));
            }
        }
    }

    public bool IsComplete
    {
        get => _isComplete;
        set
        {
            if (_isComplete != value)
            {
                _isComplete = value;
                this.NotifyOfPropertyChange(nameof(IsComplete));
                this.NotifyOfPropertyChange(nameof(StatusDisplay));
            }
        }
    }

    /// <summary>
    /// Total time from trigger to last camera completion (milliseconds).
    /// Only valid when IsComplete is true.
    /// </summary>
    public double CompletionTimeMs
    {
        get => _completionTimeMs;
        set
        {
            // Changes of 0.01 ms or less are ignored and raise no notification, so a value that
            // small is never stored.
            if (Math.Abs(_completionTimeMs - value) > 0.01)
            {
                _completionTimeMs = value;
                this.NotifyOfPropertyChange(nameof(CompletionTimeMs));
                this.NotifyOfPropertyChange(nameof(StatusDisplay));
            }
        }
    }

    /// <summary>
    /// Computed only; the setters of the values it shows raise its change.
    /// </summary>
    public string StatusDisplay
    {
        get
        {
            if (!IsComplete)
                return $"Waiting ({ReceivedCameraCount}/{ExpectedCameraCount})";
            else
                return $"Complete ({CompletionTimeMs:F0}ms)";
        }
    }

    /// <summary>
    /// Gets the first 8 characters of the sync group ID for compact display.
    /// </summary>
    public string ShortId => SyncGroupId.ToString()[..8];
}
