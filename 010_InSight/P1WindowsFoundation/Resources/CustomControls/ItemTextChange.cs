// One edit of an item's text, free of WPF types so a plain net10.0 project can compile it.
namespace P1WindowsFoundation.Resources.CustomControls;

/// <summary>An edit of the text of one item: at LocalOffset, RemovedLength characters removed and AddedText inserted.</summary>
public class ItemTextChange
{
    public ItemTextChange(int activeIndex, int localOffset, int removedLength, string addedText)
    {
        ActiveIndex = activeIndex;
        LocalOffset = localOffset;
        RemovedLength = removedLength;
        AddedText = addedText ?? "";
    }

    public int ActiveIndex { get; }

    public int LocalOffset { get; }

    public int RemovedLength { get; }

    public string AddedText { get; }
}
