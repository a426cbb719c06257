using System.Reflection;

namespace InSight
{
    /// <summary>
    /// The running program's version (the assembly version): what settings files written by this
    /// build carry, and what the About page and the splash screen show.
    /// </summary>
    internal static class Version
    {
        private static readonly System.Version Current = typeof(Version).Assembly.GetName().Version ?? new System.Version(1, 0, 0, 0);

        public static int Major => Current.Major;

        public static int Minor => Current.Minor;

        public static int Build => Current.Build;
    }
}
