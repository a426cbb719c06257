/*
 * Declares an empty camera class with only a parameterless constructor.
 */
namespace InSight.Camera
{
    public  class ConnectedCamera
    {
        public ConnectedCamera( )
        {
        }
    }
}
