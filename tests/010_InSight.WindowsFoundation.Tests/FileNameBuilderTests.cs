/*
 * Exercises the token-based name builder through a small subclass with three tokens. The
 * image-name token and the tag token, which has a fall-back, each carry an example value and a
 * placeholder, and a counter token completes the set. Blocks are added or deserialised into
 * BuildingList, then resolved against an Image record. ExampleString renders the example values
 * plus the extension, and TokenExample renders the placeholders.
 */
using System.Text.Json;
using P1WindowsFoundation.FileNameBuilder;
using P1WindowsFoundation.FileNameBuilder.Segments;
using Xunit;

namespace P1WindowsFoundation.Tests;

public class FileNameBuilderTests
{
    private sealed record Image(string Name, string Tag);

    /// <summary>A name builder with an image-name token, a tag token with a fall-back and a counter, as the program sets up its own.</summary>
    private sealed class Builder : BaseTokenPathBuildingService<Image>
    {
        public Builder() : base("Test")
        {
            ExampleFileNameExtension = ".jpg";
            // The third argument is what ExampleString shows for this token, and the fourth is
            // what TokenExample shows.
            NameToken = new Segment<Image>("[Img Name]", i => i.Name, "P0003937", "X");
            // FallBackValue replaces the token's text when the value is null or cannot be read.
            TagToken = new Segment<Image>("[Tag]", i => i.Tag, "Mast", "XXXX") { FallBackValue = "Unknown" };
            Counter = new CounterSegment<Image>("[Counter]", this);
            // SetTokens makes these three the only texts that deserialisation recognises as
            // tokens.
            SetTokens(new List<ISegment> { NameToken, TagToken, Counter });
        }

        public ISegment NameToken { get; }
        public ISegment TagToken { get; }
        public CounterSegment<Image> Counter { get; }
    }

    private static FreeTextSegment<Image> Text(string text) => new() { MutableContent = text };

    [Fact]
    public void ResolvesBlocksInOrderAndCountsPerName()
    {
        var builder = new Builder();
        builder.Counter.MutableContent = "0008";
        builder.AddBlock(builder.NameToken);
        builder.AddBlock(Text("_"));
        builder.AddBlock(builder.TagToken);
        builder.AddBlock(Text("_"));
        builder.AddBlock(builder.Counter);

        Assert.Equal("P01_Mast_0008", builder.GetResolvedString(new Image("P01", "Mast")));
        // The counter moves on with each resolve, giving 0009; the null tag gives the fall-back
        // "Unknown".
        Assert.Equal("P02_Unknown_0009", builder.GetResolvedString(new Image("P02", null)));
        // The example uses the example values and the counter's start value, plus the ".jpg"
        // extension.
        Assert.Equal("P0003937_Mast_0008.jpg", builder.ExampleString);
        // Each token shows its placeholder, and the counter shows as "####".
        Assert.Equal("X_XXXX_####", builder.TokenExample);
        Assert.True(builder.NameToken.IsInUse);
    }

    [Fact]
    public void ChangingTheNameStartsTheCounterAgain()
    {
        var builder = new Builder();
        builder.AddBlock(builder.Counter);
        builder.GetResolvedString(new Image("a", "b"));
        builder.GetResolvedString(new Image("a", "b"));

        // Passing 0 inserts the text block at the front; changing the blocks restarts the counter,
        // so the next name ends in 0001.
        builder.AddBlock(Text("x"), 0);

        Assert.Equal("x0001", builder.GetResolvedString(new Image("a", "b")));
    }

    [Fact]
    public void UsedBlocksSurviveARoundTripIntoAFreshBuilder()
    {
        var builder = new Builder();
        builder.Counter.MutableContent = "01";
        builder.AddBlock(Text("IMG-"));
        builder.AddBlock(builder.TagToken);
        // An empty text block is kept, so it has to survive serialisation as well.
        builder.AddBlock(Text(""));
        builder.AddBlock(builder.Counter);
        var serialized = builder.SerializeUsedBlocks();

        var copy = new Builder();
        copy.DeserializeBlocks(serialized);

        Assert.Equal(builder.GetResolvedString(new Image("n", "T")), copy.GetResolvedString(new Image("n", "T")));
        Assert.True(copy.TagToken.IsInUse);
        Assert.False(copy.NameToken.IsInUse);
        // The recipe file keeps folder and file blocks apart with colons.
        Assert.DoesNotContain(':', serialized);
    }

    [Fact]
    public void TextThatLooksLikeNoTokenStaysText()
    {
        var copy = new Builder();
        // "[Date]" is not one of the builder's tokens, so it comes back as literal text, while
        // "[Tag]" becomes the tag token.
        copy.DeserializeBlocks(JsonSerializer.Serialize(new[] { "[Date]", "[Tag]" }));

        Assert.Equal("[Date]Mast", copy.GetResolvedString(new Image("n", "Mast")));
    }

    [Fact]
    public void UnreadableBlocksLeaveAnEmptyName()
    {
        var builder = new Builder();
        builder.AddBlock(builder.NameToken);

        // Unreadable JSON clears the existing blocks instead of keeping them, and marks every
        // token as unused again.
        builder.DeserializeBlocks("not json");

        Assert.Empty(builder.BuildingList);
        Assert.False(builder.NameToken.IsInUse);
        Assert.Equal(".jpg", builder.ExampleString);
    }

    [Fact]
    public void ATokenThatCannotBeReadGivesItsFallBack()
    {
        var builder = new Builder();
        builder.AddBlock(builder.TagToken);

        // A null image cannot be read, so the tag token resolves to its fall-back.
        Assert.Equal("Unknown", builder.GetResolvedString(null));
    }
}
