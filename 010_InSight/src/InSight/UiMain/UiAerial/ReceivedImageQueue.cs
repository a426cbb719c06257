using InSight.Definitions;
using InSight.Project;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace InSight.UiMain.UiAerial
{
    /// <summary>
    /// This class solves the problem with triggering capturing of a bunch of images too often causing issues with
    /// writing images to disk too often. The profound indication of this issue is a AutoMatPro SDK error (41) and a
    /// processEnvelope error from ImageProcNode. When this situation arises, we double the wait time in the image write queue.
    /// We also use this in the marking mode on Aerials since the camera reports multiple photos for each trigger in this case.
    /// Recommendation (2023-12-21):
    /// Due to the complexity of pressure on the system CPU, IO and other aspects, there is no clear method to calculate this time. An adaptive algorithm is need.
    /// If error 41 is returned when writing files, we need to automatically increment this time. And when error 41 is not returned within 30 seconds, we need to decrement it.
    /// Also make sure only one write action is being executed at a time.
    /// </summary>
    internal class ReceivedImageQueue
    {
        /// <summary>
        /// Holds file paths until the batch is flushed. _lock guards the enqueue timestamp and the
        /// drain, so a drain and its timestamp reset stay together.
        /// </summary>
        private readonly ConcurrentQueue<string> _queue = new ConcurrentQueue<string>();
        private readonly object _lock = new object();
        private readonly int _maxQueueSizeDefault = 1;
        private int _maxQueueSize;
        private DateTime _lastEnqueueTime;
        private readonly int _intervalMs = 100;
        private readonly TimeSpan _timeout = TimeSpan.FromMilliseconds(500);
        private readonly CancellationTokenSource _cancelToken = new CancellationTokenSource();
        private readonly ProjectManager _projectManager;

        public ReceivedImageQueue(ProjectManager projectManager)
        {
            // The loop starts before the fields below are assigned. _maxQueueSize starts from
            // _maxQueueSizeDefault.
            Task.Run(() => TaskMain(_cancelToken.Token));
            _projectManager = projectManager;
            _maxQueueSize = _maxQueueSizeDefault;
        }

        public void Add(string fullPath)
        {
            _queue.Enqueue(fullPath);
            lock (_lock)
            {
                _lastEnqueueTime = DateTime.UtcNow;
            }
        }
        public void Stop()
        {
            _cancelToken.Cancel();
        }

        /// <summary>
        /// Wakes every 100 ms. It flushes when no file has arrived for 500 ms, or when the queue
        /// grows past _maxQueueSize.
        /// </summary>
        private async Task TaskMain(CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                // Cancellation throws out of Task.Delay and ends the loop.
                await Task.Delay(_intervalMs, token);
                DateTime lastEnqueueTime;
                lock (_lock)
                {
                    lastEnqueueTime = _lastEnqueueTime;
                }
                // The timeout branch also fires on an empty queue. That drain is a no-op apart
                // from resetting the timestamp.
                if (((DateTime.UtcNow - lastEnqueueTime) > _timeout) || _queue.Count > _maxQueueSize)
                {
                    var fileList = new List<string>();
                    lock (_lock)
                    {
                        while (_queue.TryDequeue(out var item))
                        {
                            fileList.Add(item);
                        }
                        _lastEnqueueTime = DateTime.UtcNow;
                    }
                    if (fileList.Count > 0)
                    {
                        // Double or lower the max queue wait time
                        if (fileList.Count > (_maxQueueSize + 1))
                        {
                            _maxQueueSize *= 2;
                        }
                        else if (fileList.Count < (_maxQueueSize / 2))
                        {
                            _maxQueueSize = Math.Max(_maxQueueSize / 2, _maxQueueSizeDefault);
                        }
                        Logger.LogDebug($"ImageQueueSize: {_maxQueueSize}");
                        // Not awaited, so the next flush may overlap a write that is still in
                        // progress.
                        _ = AddIIQFiles(fileList);
                    }
                }
            }
        }
        /// <summary>
        /// The batch is dropped when no project is open. A failed add shows a popup and logs a
        /// warning.
        /// </summary>
        private async Task AddIIQFiles(List<string> fileList)
        {
            Logger.LogDebug($"Adding {fileList.Count} IIQ files");

            var project = _projectManager.CurrentProject;
            if (project == null)
            {
                Logger.LogDebug("No current project");
                return;
            }
            var result = await project.TryAddImages(fileList);
            if (!result)
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber,
                    Strings.Lookup("Message.Title", "Camera"),
                    Strings.Lookup("Message.Message", "Failed adding image to the project"),
                    null,
                    true);
                Logger.LogWarning("Unable to add all images to project");
            }
        }
    }
}
