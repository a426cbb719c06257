/*
 * Names the colour adjustment tabs, RGB, red, green, blue and luma, with fixed values.
 */
namespace InSight.UiAdjustmentTools;

public enum TabGroup
{
    Rgb = 0,
    Red = 1,
    Green = 2,
    Blue = 3,
    Luma = 4
}
