/*
 * Lists the positions with fixed values. Zero is Unknown, so an unset field defaults to it.
 */
namespace InSight.Process;

public enum Position
{
    Unknown = 0,
    RGB0 = 1,
    RGB1 = 2,
    NIR0 = 3
}
