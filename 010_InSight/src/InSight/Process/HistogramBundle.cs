/*
 * Holds a read-only snapshot of histograms keyed by HistogramStage and looks them up by stage.
 */
using P1.ImageSdk;

namespace InSight.Process;

internal class HistogramBundle
{
    public HistogramBundle(IDictionary<HistogramStage, P1.ImageSdk.Histogram> histograms)
    {
        // Copying means later changes to the caller's dictionary don't show here. A null argument
        // throws.
        Histograms = new Dictionary<HistogramStage, P1.ImageSdk.Histogram>(histograms);
    }

    public IReadOnlyDictionary<HistogramStage, P1.ImageSdk.Histogram> Histograms { get; }

    public bool TryGetHistogram(HistogramStage stage, out P1.ImageSdk.Histogram histogram)
    {
        return Histograms.TryGetValue(stage, out histogram);
    }
}
