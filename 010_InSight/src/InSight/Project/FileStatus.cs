/*
 * Tracks a file through import: not started, in progress, failed or completed.
 */
namespace InSight.Project
{
	public enum FileStatus
	{
		ImportNotStarted,
		Importing,
		ImportFailed,
		ImportCompleted,
	}
}
