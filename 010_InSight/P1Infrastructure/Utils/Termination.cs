namespace P1Infrastructure.Utils;

/// <summary>
/// Tells the parts of the program that it is about to end: they subscribe to
/// <see cref="OnBeginTerminate"/> to stop their threads, copies and searches, and the program's
/// close calls <see cref="BeginTerminate"/> once.
/// </summary>
public static class Termination
{
    public static event Action OnBeginTerminate;

    /// <summary>True once the program has begun to end.</summary>
    public static bool IsTerminating { get; private set; }

    /// <summary>Raises <see cref="OnBeginTerminate"/> (only the first call does).</summary>
    public static void BeginTerminate()
    {
        if (IsTerminating)
            return;
        IsTerminating = true;
        OnBeginTerminate?.Invoke();
    }
}
