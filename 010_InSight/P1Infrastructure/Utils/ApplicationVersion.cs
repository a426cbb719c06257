namespace P1Infrastructure.Utils;

/// <summary>The program's version, release type and copyright text, as the About box shows them.</summary>
public class ApplicationVersion(int major, int minor, int build, string releaseType, string copyright)
{
    public readonly int major = major;
    public readonly int minor = minor;
    public readonly int build = build;
    public readonly string releaseType = releaseType;
    public readonly string copyright = copyright;

    public override string ToString() => $"{major}.{minor}.{build} {releaseType}".TrimEnd();
}
