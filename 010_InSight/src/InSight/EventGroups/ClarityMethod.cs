/*
 * Lists the clarity methods with fixed integer values, Neutral being zero.
 */
namespace InSight.EventGroups;

public enum ClarityMethod
{
    Neutral = 0,
    Punch = 1,
    Natural = 2
}
