/*
 * Exposes the ImageData that an image-processing call works on.
 */
using InSight.Project;

namespace InSight.TokenPathBuildingService;

interface IProcessImageParams
{
    ImageData ImageData { get; }
}
