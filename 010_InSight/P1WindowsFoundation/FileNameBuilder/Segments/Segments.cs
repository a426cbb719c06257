// The blocks a file or folder name is built from (tokens, counters and free text). No WPF type is
// used here, so a plain net10.0 project can compile and test these files.
using System.ComponentModel;
using System.Globalization;
using System.Runtime.CompilerServices;

namespace P1WindowsFoundation.FileNameBuilder.Segments;

/// <summary>One block of a built name.</summary>
public interface ISegment : INotifyPropertyChanged
{
    /// <summary>The token's name as shown on its block (e.g. "[Date]"); for free text, the text.</summary>
    string DisplayName { get; }

    string ToolTip { get; set; }

    /// <summary>Whether the block is placed in the name.</summary>
    bool IsInUse { get; set; }

    /// <summary>The text used when the block resolves to nothing.</summary>
    string FallBackValue { get; set; }

    /// <summary>A sample value for previews.</summary>
    string ExampleValue { get; }

    /// <summary>The shape of the value for previews (e.g. "XXXX-XX-XX").</summary>
    string Pattern { get; }

    /// <summary>The block's text for one set of parameters.</summary>
    string Resolve(object parameters);
}

/// <summary>A block whose text the user edits.</summary>
public interface IMutableSegment : ISegment
{
    string MutableContent { get; set; }
}

public abstract class SegmentBase : ISegment
{
    private bool _isInUse;
    private string _toolTip = "";

    public event PropertyChangedEventHandler PropertyChanged;

    public abstract string DisplayName { get; }

    public string ToolTip
    {
        get => _toolTip;
        set { _toolTip = value; OnPropertyChanged(); }
    }

    public bool IsInUse
    {
        get => _isInUse;
        set
        {
            if (_isInUse == value) return;
            _isInUse = value;
            OnPropertyChanged();
        }
    }

    public string FallBackValue { get; set; } = "";

    public abstract string ExampleValue { get; }

    public virtual string Pattern => ExampleValue;

    public abstract string Resolve(object parameters);

    protected void OnPropertyChanged([CallerMemberName] string name = null) =>
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

    protected string OrFallBack(string value) => string.IsNullOrEmpty(value) ? FallBackValue ?? "" : value;
}

/// <summary>A token whose value is read from the parameters of type T.</summary>
public class Segment<T> : SegmentBase
{
    private readonly string _name;
    private readonly Func<T, string> _resolve;
    private readonly string _example;
    private readonly string _pattern;

    public Segment(string name, Func<T, string> resolve, string example, string pattern)
    {
        _name = name;
        _resolve = resolve;
        _example = example ?? "";
        _pattern = pattern ?? "";
    }

    public override string DisplayName => _name;

    public override string ExampleValue => _example;

    public override string Pattern => _pattern;

    public override string Resolve(object parameters)
    {
        if (parameters is not T typed || _resolve == null)
            return OrFallBack(null);
        try
        {
            return OrFallBack(_resolve(typed));
        }
        catch (Exception)
        {
            // A value that cannot be read (e.g. no metadata) gives the fall-back text.
            return OrFallBack(null);
        }
    }
}

/// <summary>
/// A running number: its editable text is the first number, and its length the number of digits
/// (e.g. "0001" gives 0001, 0002, ...). Each resolution takes the next number; a change of the
/// owner's building list or of the text starts again from the first number.
/// </summary>
public class CounterSegment<T> : SegmentBase, IMutableSegment
{
    private readonly string _name;
    private string _content = "0001";
    private long _next;

    public CounterSegment(string name, INotifyPropertyChanged owner)
    {
        _name = name;
        _next = First;
        if (owner != null)
            owner.PropertyChanged += (_, _) => Reset();
    }

    public override string DisplayName => _name;

    public string MutableContent
    {
        get => _content;
        set
        {
            _content = value ?? "";
            Reset();
            OnPropertyChanged();
        }
    }

    public override string ExampleValue => Format(First);

    public override string Pattern => new string('#', Math.Max(1, Digits.Length));

    private string Digits => new string((_content ?? "").Where(char.IsDigit).ToArray());

    private long First => long.TryParse(Digits, NumberStyles.None, CultureInfo.InvariantCulture, out var v) ? v : 1;

    public void Reset() => Interlocked.Exchange(ref _next, First);

    public override string Resolve(object parameters) => Format(Interlocked.Increment(ref _next) - 1);

    private string Format(long value) => value.ToString(new string('0', Math.Max(1, Digits.Length)), CultureInfo.InvariantCulture);
}

/// <summary>Text typed between tokens.</summary>
public class FreeTextSegment<T> : SegmentBase, IMutableSegment
{
    private string _content = "";

    public FreeTextSegment()
    {
        IsInUse = true;
    }

    public string MutableContent
    {
        get => _content;
        set
        {
            _content = value ?? "";
            OnPropertyChanged();
            OnPropertyChanged(nameof(DisplayName));
        }
    }

    public override string DisplayName => _content;

    public override string ExampleValue => _content;

    public override string Resolve(object parameters) => _content;
}

/// <summary>The free text that stands in for a token while its text is edited.</summary>
public class FreeTextCounterSegment<T> : FreeTextSegment<T>
{
}
