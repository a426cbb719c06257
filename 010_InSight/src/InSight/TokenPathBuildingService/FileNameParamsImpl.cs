/*
 * Carries one ImageData as the parameter object that name segments read from.
 */
using InSight.Project;

namespace InSight.TokenPathBuildingService;

internal class FileNameParamsImpl(ImageData imageData) : IProcessImageParams
{
	public ImageData ImageData { get; } = imageData;
}
