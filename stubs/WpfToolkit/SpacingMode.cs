// Stand-in for the VirtualizingWrapPanel package (namespace WpfToolkit.Controls, not served):
// the spacing modes of its panel, which the camera program's view models hold.
namespace WpfToolkit.Controls;

/// <summary>How a wrap panel spreads leftover space in a row.</summary>
public enum SpacingMode
{
    /// <summary>No spacing; items stay packed at the start of the row.</summary>
    None,

    /// <summary>Equal space around every item.</summary>
    Uniform,

    /// <summary>Space between items only.</summary>
    BetweenItemsOnly,

    /// <summary>Space at the start and end of the row only.</summary>
    StartAndEndOnly,
}
