/*
 * Lists the fields that images can be sorted by, from capture number to serial number.
 */
namespace InSight.UiMain
{
	public enum ImageSortOption
	{
		CaptureNumber,
		GpsTimestamp,
		Quality,
		Processed,
		CustomTag,
		Altitude,
		Latitude,
		Longitude,
		Pitch,
		Roll,
		Yaw,
		RawPath,
		ExifTime,
		SerialNo,
	}
}
