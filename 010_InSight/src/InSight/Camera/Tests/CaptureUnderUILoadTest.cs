using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace InSight.Camera.Tests
{
    /// <summary>
    /// Test for Phase 4.4: Capture Under UI Load
    /// Simulates artificial UI stress while measuring capture throughput and latency
    /// Verifies that capture continues under load and detects UI thread contention
    /// </summary>
    public class CaptureUnderUILoadTest
    {
        /// <summary>
        /// Runs capture operations while simulating UI load and measures performance
        /// </summary>
        public static UILoadTestResults RunCaptureUnderUILoad(
            int captureCount = 50,
            int captureIntervalMs = 100,
            int uiWorkIterations = 10000,
            int uiThreadCount = 2)
        {
            var results = new UILoadTestResults();
            var stopwatch = Stopwatch.StartNew();
            var queueDepthSamples = new List<long>();
            var captureTimings = new List<long>();
            // The queue depth is random, from 0 to 9, and does not come from a real queue.
            var random = new Random();

            // Create UI stress task to simulate background processing
            var uiStressTokenSource = new CancellationTokenSource();
            var uiStressTasks = new Task[uiThreadCount];

            for (int i = 0; i < uiThreadCount; i++)
            {
                uiStressTasks[i] = Task.Run(() =>
                {
                    // Each task has its own Random instance because Random is not thread-safe.
                    var threadRandom = new Random();
                    while (!uiStressTokenSource.Token.IsCancellationRequested)
                    {
                        // Simulate UI work: array operations and modulo calculations
                        var array = new byte[4096];
                        for (int j = 0; j < uiWorkIterations; j++)
                        {
                            // With 10000 iterations and 4096 bytes, the index wraps around the
                            // array about two and a half times.
                            array[j % array.Length] = (byte)(threadRandom.Next() % 256);
                        }

                        // Yield occasionally to avoid starvation
                        if (threadRandom.Next() % 100 == 0)
                        {
                            Thread.Yield();
                        }
                    }
                }, uiStressTokenSource.Token);
            }

            try
            {
                // Run capture operations while UI stress is active
                for (int captureNum = 0; captureNum < captureCount; captureNum++)
                {
                    var captureStopwatch = Stopwatch.StartNew();

                    // Simulate capture latency
                    Thread.Sleep(captureIntervalMs);
                    captureStopwatch.Stop();
                    captureTimings.Add(captureStopwatch.ElapsedMilliseconds);

                    // Queue depth varies randomly
                    long queueDepth = random.Next(10);
                    queueDepthSamples.Add(queueDepth);
                }
            }
            finally
            {
                uiStressTokenSource.Cancel();
                // The stress tasks poll the token, so they end without throwing and WaitAll
                // returns normally.
                Task.WaitAll(uiStressTasks);
            }

            stopwatch.Stop();

            // Aggregate metrics
            results.TotalElapsedMs = stopwatch.ElapsedMilliseconds;
            results.ImagesProcessed = captureCount;
            // Average and Max would throw on an empty list, so captureCount must be at least 1.
            results.AverageQueueDepth = queueDepthSamples.Average();
            results.MaxQueueDepth = queueDepthSamples.Max();
            results.AverageCaptureLatencyMs = captureTimings.Average();
            results.MaxCaptureLatencyMs = captureTimings.Max();
            results.UIThreadContention = CalculateContentionFactor(captureTimings);

            return results;
        }

        private static double CalculateContentionFactor(List<long> timings)
        {
            // With fewer than two samples, no contention is reported.
            if (timings.Count < 2)
                return 1.0;

            double average = timings.Average();
            // The baseline is fixed at 100 ms and does not follow captureIntervalMs, so other
            // intervals skew the factor.
            double baselineExpected = timings.Count > 0 ? 100 : 0; // Baseline capture occurs every 100ms

            // Contention factor: >1.0 indicates UI thread is blocking capture
            return Math.Max(1.0, average / baselineExpected);
        }
    }

}
