/*
 * Reports progress. Text and increments are write-only, while the current and maximum values are
 * read-write.
 */
namespace InSight.UiSplashScreen;

public interface IProgress
{
    string ProgressText { set; }

    int IncrementProgress { set; }

    int Progress { get; set; }

    int MaxProgress { get; set; }
}
