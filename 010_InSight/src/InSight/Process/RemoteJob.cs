/*
 * Pairs an image record with the node parameters built for it, so results can be written back
 * after processing.
 */
using System.Text.Json;
using ImageProcessNode;
using InSight.Project;

namespace InSight.Process;

internal class RemoteJob
{
    public RemoteJob(ImageData imageData, ProcessNodeParameters parameters)
    {
        ImageData = imageData;
        Parameters = parameters;
    }

    public ImageData ImageData { get; }

    public ProcessNodeParameters Parameters { get; }
}
