/*
 * Sets up folder-name building with a single token, the image's custom tag, and no example
 * extension. The segment has an empty tooltip and carries Unknown as its FallBackValue.
 */
using P1Infrastructure.Localization;
using P1WindowsFoundation.FileNameBuilder;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace InSight.TokenPathBuildingService;

internal class FolderNameBuildingService : BaseTokenPathBuildingService<IProcessImageParams>
{
	public FolderNameBuildingService() : base("FolderNameBuildingService")
	{
		ExampleFileNameExtension = "";

		List<ISegment> tokens = new()
		{
			new Segment<IProcessImageParams>(Strings.Lookup("FolderName.Param", "[Custom Tag]"),
				t => t.ImageData.CustomTag, "Power mast 1", "X")
			{
				ToolTip = "",
				FallBackValue = "Unknown"
			},
		};

		SetTokens(tokens);
	}
}
