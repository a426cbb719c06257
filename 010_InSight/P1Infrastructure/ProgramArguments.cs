namespace P1Infrastructure;

/// <summary>
/// The program's command line: switches ("-name") and named parameters, written "-name value" or
/// "-name=value". Names are matched without regard to case.
/// </summary>
public class ProgramArguments
{
    private readonly string[] _args;

    public ProgramArguments(string[] args)
    {
        _args = args ?? [];
    }

    /// <summary>True where the command line holds <paramref name="name"/>, alone or with a value.</summary>
    public bool CheckCommandLineArgument(string name) =>
        _args.Any(a => a.Equals(name, StringComparison.OrdinalIgnoreCase) || a.StartsWith(name + "=", StringComparison.OrdinalIgnoreCase));

    /// <summary>The value of parameter <paramref name="name"/>, or null.</summary>
    public string GetNamedParameter(string name) => TryGetNamedParameter(name, out string value) ? value : null;

    public bool TryGetNamedParameter(string name, out string value)
    {
        for (int i = 0; i < _args.Length; i++)
        {
            if (_args[i].StartsWith(name + "=", StringComparison.OrdinalIgnoreCase))
            {
                value = _args[i][(name.Length + 1)..];
                return true;
            }
            if (_args[i].Equals(name, StringComparison.OrdinalIgnoreCase) && i + 1 < _args.Length)
            {
                value = _args[i + 1];
                return true;
            }
        }
        value = null;
        return false;
    }
}
