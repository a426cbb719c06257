namespace P1Infrastructure.Utils;

/// <summary>
/// GPS time: weeks and seconds counted from the GPS epoch (1980-01-06 00:00:00), which runs ahead
/// of UTC by the leap seconds added since then.
/// </summary>
public static class DateTimeExtensions
{
    public static readonly DateTime GpsEpoch = new(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc);

    /// <summary>Seconds GPS time is ahead of UTC.</summary>
    public const int GpsLeapSeconds = 18;

    private const double SecondsPerWeek = 7 * 24 * 3600;

    /// <summary>The time <paramref name="week"/> weeks and <paramref name="seconds"/> seconds after the GPS epoch, with no leap seconds applied.</summary>
    public static DateTime FromUtcWeeksAndSeconds(this uint week, double seconds) =>
        GpsEpoch.AddDays(7.0 * week).AddTicks((long)Math.Round(seconds * TimeSpan.TicksPerSecond));

    /// <summary>The GPS week and seconds of a UTC time (the leap seconds are added).</summary>
    public static void GpsWeeksAndSeconds(DateTime utc, out uint week, out double seconds) =>
        GpsWeeksAndSecondsFromGpsDate(utc.AddSeconds(GpsLeapSeconds), out week, out seconds);

    /// <summary>The week and seconds of a time that is already on the GPS scale.</summary>
    public static void GpsWeeksAndSecondsFromGpsDate(DateTime gpsTime, out uint week, out double seconds)
    {
        double total = (DateTime.SpecifyKind(gpsTime, DateTimeKind.Utc) - GpsEpoch).Ticks / (double)TimeSpan.TicksPerSecond;
        week = (uint)Math.Floor(total / SecondsPerWeek);
        seconds = total - week * SecondsPerWeek;
    }

    /// <summary>Microseconds since the Unix epoch.</summary>
    public static long ToUnixMicroseconds(this DateTime time) =>
        (DateTime.SpecifyKind(time, DateTimeKind.Utc) - DateTime.UnixEpoch).Ticks / (TimeSpan.TicksPerMillisecond / 1000);
}
