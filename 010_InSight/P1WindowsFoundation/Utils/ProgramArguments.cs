// The program's command line, free of WPF types so a plain net10.0 project can compile and test it.
namespace P1WindowsFoundation.Utils;

/// <summary>
/// The command line: switches ("-name") and named parameters ("-name value" or "-name=value").
/// Names match without regard to case.
/// </summary>
public class ProgramArguments
{
    private readonly string[] _arguments;

    public ProgramArguments(string[] arguments)
    {
        _arguments = arguments ?? Array.Empty<string>();
    }

    /// <summary>Whether the switch or parameter is given.</summary>
    public bool CheckCommandLineArgument(string name) =>
        _arguments.Any(a => IsName(a, name) || a.StartsWith(name + "=", StringComparison.OrdinalIgnoreCase));

    /// <summary>The parameter's value, or null when it is not given.</summary>
    public string GetNamedParameter(string name) => TryGetNamedParameter(name, out var value) ? value : null;

    public bool TryGetNamedParameter(string name, out string value)
    {
        for (var i = 0; i < _arguments.Length; i++)
        {
            if (_arguments[i].StartsWith(name + "=", StringComparison.OrdinalIgnoreCase))
            {
                value = _arguments[i].Substring(name.Length + 1);
                return true;
            }
            // The next argument is the value, unless it is itself a switch.
            if (IsName(_arguments[i], name) && i + 1 < _arguments.Length && !_arguments[i + 1].StartsWith("-", StringComparison.Ordinal))
            {
                value = _arguments[i + 1];
                return true;
            }
        }
        value = null;
        return false;
    }

    private static bool IsName(string argument, string name) => string.Equals(argument, name, StringComparison.OrdinalIgnoreCase);
}
