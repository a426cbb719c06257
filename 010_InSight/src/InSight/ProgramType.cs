/*
 * Names the three programs. IApplicationContext.ProgramId returns one of these values.
 */
namespace InSight;
public enum ProgramType
{
    InSight,
    iXTrigger,
    iXView
}
