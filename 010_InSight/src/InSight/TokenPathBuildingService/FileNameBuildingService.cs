/*
 * Defines the tokens for building image file names: the raw image name without its extension, the
 * GPS timestamp formatted with dateFormat, and a counter tied to this service. Each token has a
 * label, example text, a placeholder mask and a tooltip. The constructor hands the whole list to
 * the base class through SetTokens.
 */
using System.IO;
using InSight.Project;
using P1Infrastructure.Localization;
using P1WindowsFoundation.FileNameBuilder;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace InSight.TokenPathBuildingService;

internal class FileNameBuildingService : BaseTokenPathBuildingService<IProcessImageParams>
{
	public FileNameBuildingService() : base("FileNameBuildingService")
	{
		ExampleFileNameExtension = ".jpg";

		var tokens = new List<ISegment>
		{
			new Segment<IProcessImageParams>(Strings.Lookup("FileName.Param", "[Img Name]"),
				t => Path.GetFileNameWithoutExtension(t.ImageData.AbsoluteRawPath) ?? "", "P0003937", "X")
			{
				ToolTip = Strings.Lookup("FileName.ToolTip", "The original IIQ filename")
			},
			new Segment<IProcessImageParams>(Strings.Lookup("FileName.Param", "[Date]"),
				t => FormatGpsTimeStamp(t.ImageData.MetaData, dateFormat) ?? "", "2024-05-31", "XXXX-XX-XX")
			{
				ToolTip = Strings.Lookup("FileName.ToolTip", "GPS time")
			},
			new CounterSegment<IProcessImageParams>(Strings.Lookup("FileName.Param", "[Counter]"), this)
			{
				ToolTip = Strings.Lookup("FileName.ToolTip", "ENTER: start/stop edit the block; ESC: stop edit the block")
			}
		};

		SetTokens(tokens);
	}
	
    /// <summary>
    /// Formats the UTC GPS timestamp from the metadata with the given format string.
    /// </summary>
    internal static string FormatGpsTimeStamp(ImageMetaData imageMetadata, string format)
    {
        return imageMetadata.GpsTimeStampUTC.ToString(format);
    }
	
}
