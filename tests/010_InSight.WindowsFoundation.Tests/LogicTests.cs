/*
 * Pins down small pure helpers: histogram outline points, luma from three channels, a flag-driven
 * colour pick and command-line parameter parsing.
 */
using P1WindowsFoundation.Histogram;
using P1WindowsFoundation.Resources;
using P1WindowsFoundation.Utils;
using Xunit;

namespace P1WindowsFoundation.Tests;

public class HistogramCurveTests
{
    [Fact]
    public void OutlineSpansTheAreaWithTheFullestBinAtTheTop()
    {
        // With three bins over width 100 the x steps are 0, 50 and 100. Each y is 50 minus
        // count/10*50, giving 50, 25 and 0. Extra points at (0,50) and (100,50) close the shape on
        // the baseline.
        var points = HistogramCurves.Outline(new[] { 0, 5, 10 }, 100, 50);

        Assert.Equal(new (double, double)[] { (0, 50), (0, 50), (50, 25), (100, 0), (100, 50) }, points);
    }

    [Fact]
    public void EmptyOrAllZeroChannelsDrawNothingAbove()
    {
        Assert.Empty(HistogramCurves.Outline(Array.Empty<int>(), 100, 50));
        // With no nonzero bin, every point stays on the baseline at y = 50.
        Assert.All(HistogramCurves.Outline(new[] { 0, 0 }, 100, 50), p => Assert.Equal(50, p.Y));
    }

    [Fact]
    public void LumaWeighsTheChannelsAndStopsAtTheShortest()
    {
        // Only two entries come out, because green is the shortest channel. Red at 100 gives 30
        // and green at 100 gives 59, showing weights of 0.30 and 0.59.
        var luma = HistogramCurves.Luma(new[] { 100, 0, 7 }, new[] { 0, 100 }, new[] { 0, 0, 9 });

        Assert.Equal(new[] { 30, 59 }, luma);
    }
}

public class ColorChoiceTests
{
    /// <summary>
    /// A "first|second" parameter gives the first when the flag is true and the second when it is
    /// false. A single value is returned as it is, and null stays null.
    /// </summary>
    [Theory]
    [InlineData(true, "#FF6F6F6F|#FF493414", "#FF6F6F6F")]
    [InlineData(false, "#FF6F6F6F|#FF493414", "#FF493414")]
    [InlineData(false, "Red", "Red")]
    [InlineData(true, null, null)]
    public void PicksByTheFlag(bool flag, string? parameter, string? expected) =>
        Assert.Equal(expected, ColorChoice.Pick(flag, parameter));
}

public class ProgramArgumentsTests
{
    [Fact]
    public void ReadsNamedParametersInBothFormsWhateverTheCase()
    {
        // Parameters can be given as "-name value" or "-name=value", and names match whatever
        // their case.
        var arguments = new ProgramArguments(new[] { "-sourceRootDirectory", @"C:\in", "-OUTPUTFILETYPE=tiff", "-test" });

        Assert.Equal(@"C:\in", arguments.GetNamedParameter("-sourceRootDirectory"));
        Assert.True(arguments.TryGetNamedParameter("-outputFileType", out var type));
        Assert.Equal("tiff", type);
        Assert.True(arguments.CheckCommandLineArgument("-test"));
        Assert.False(arguments.CheckCommandLineArgument("-debug"));
    }

    [Fact]
    public void ASwitchFollowedByASwitchHasNoValue()
    {
        var arguments = new ProgramArguments(new[] { "-destinationRootDirectory", "-test" });

        // A name followed directly by another switch has no value, and an unknown name gives null.
        Assert.False(arguments.TryGetNamedParameter("-destinationRootDirectory", out _));
        Assert.Null(arguments.GetNamedParameter("-missing"));
    }
}
