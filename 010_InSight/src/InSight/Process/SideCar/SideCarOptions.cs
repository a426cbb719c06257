/*
 * Two independent flags, one for stitching and one for stacking.
 */
namespace InSight.Process.SideCar;

internal class SideCarOptions {
    public bool Stitch { get; set; }
    public bool Stack { get; set; }
}
