/*
 * Integer identifiers passed along with popup messages, such as Calibrations in the calibration
 * manager. NoMessageNumber is -1, outside the positive ids listed here.
 */
namespace InSight.Definitions;

internal static class MessageNumber
{
    public const int NoMessageNumber = -1;

    //Tests
    public const int Test1 = 1;
    public const int Test2 = 2;
    public const int Test3 = 3;
    public const int Test4 = 4;
    public const int Test5 = 5;
    public const int Test6 = 6;
    public const int Test7 = 7;

    //Status during Processing
    public const int OutOfDiskSpace = 10;
    public const int FailedInitImageData = 11;
    public const int TryAddingTheSameImageTwice = 12;
    public const int UnauthorizedAccess = 13;

    public const int Calibrations = 14;
}
