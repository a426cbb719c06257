namespace P1WindowsFoundation.UiProgressBar;

/// <summary>A progress display that work reports to from any thread.</summary>
public interface IProgressBar
{
    Task SetMax(int max);

    Task SetProgress(int step);

    Task SetTextAndProgress(string stepText, int step);

    Task UpdateProgress(int deltaStep, string stepText = null);

    Task IncrementProgress();

    int GetMax();

    int GetProgress();

    void Close();
}

/// <summary>A progress display with a cancel button.</summary>
public interface ICancelableProgressBar : IProgressBar
{
    void Cancel();
}
