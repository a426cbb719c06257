/*
 * Bundles one image conversion request: the raw image, the conversion settings, the histogram
 * stages, an optional tag and an optional completion callback, all read-only once built.
 */
using P1.ImageSdk;
using System;
using System.Collections.Generic;

namespace InSight.Process
{
    internal class ProcessJob
    {
        public ProcessJob(RawImage rawImage, ConvertConfig convertConfig, Action<System.Windows.Media.Imaging.BitmapSource, object, double, HistogramBundle, string>? onCompletion, object? tag, List<HistogramStage> histogramStages)
        {
            RawImage = rawImage;
            // The settings are kept as the result of Clone rather than as the caller's reference,
            // while the stage list stays shared with the caller.
            ConvertConfig = convertConfig.Clone();
            OnCompletion = onCompletion;
            HistogramStages = histogramStages;
            Tag = tag;
        }

        public RawImage RawImage { get; }
        public ConvertConfig ConvertConfig { get; }
        public Action<System.Windows.Media.Imaging.BitmapSource, object, double, HistogramBundle, string>? OnCompletion { get; }
        public List<HistogramStage> HistogramStages { get; }
        public object? Tag { get; }
    }
}
