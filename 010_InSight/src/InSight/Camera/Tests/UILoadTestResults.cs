namespace InSight.Camera.Tests
{
    /// <summary>
    /// Results from capture under UI load test
    /// </summary>
    public class UILoadTestResults
    {
        /// <summary>
        /// Total elapsed time for capture operations under UI load (milliseconds)
        /// </summary>
        public long TotalElapsedMs { get; set; }

        /// <summary>
        /// Total number of capture operations performed
        /// </summary>
        public int ImagesProcessed { get; set; }

        /// <summary>
        /// Average queue depth observed during test
        /// </summary>
        public double AverageQueueDepth { get; set; }

        /// <summary>
        /// Maximum queue depth observed during test
        /// </summary>
        public long MaxQueueDepth { get; set; }

        /// <summary>
        /// Average capture latency under UI load (milliseconds)
        /// </summary>
        public double AverageCaptureLatencyMs { get; set; }

        /// <summary>
        /// Maximum capture latency observed under UI load (milliseconds)
        /// </summary>
        public long MaxCaptureLatencyMs { get; set; }

        /// <summary>
        /// UI thread contention factor (1.0 = no contention, >1.0 = contention detected)
        /// Calculated as average capture time / baseline capture time
        /// </summary>
        public double UIThreadContention { get; set; }

        /// <summary>
        /// Formats a multi-line report of the results.
        /// </summary>
        public override string ToString()
        {
            return $@"
=== CAPTURE UNDER UI LOAD TEST RESULTS ===
Total Elapsed: {TotalElapsedMs}ms
Images Processed: {ImagesProcessed}

Queue Metrics:
  Average Depth: {AverageQueueDepth:F2}
  Max Depth: {MaxQueueDepth}

Latency Metrics:
  Average Capture Latency: {AverageCaptureLatencyMs:F2}ms
  Max Capture Latency: {MaxCaptureLatencyMs}ms

Contention Factor: {UIThreadContention:F2}x
  (1.0 = no contention, >1.0 = UI load impact detected)

Throughput: {(ImagesProcessed * 1000.0) / TotalElapsedMs:F2} images/sec
";
        }
    }
}
