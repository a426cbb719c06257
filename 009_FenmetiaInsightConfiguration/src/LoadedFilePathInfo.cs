/*
 * A value pairing a file path with a flag saying whether that file is an adapter.
 */
namespace Fenmetia.Insight.Configuration
{
    public struct LoadedFilePathInfo
    {
        private string _FilePath;
        private bool _IsAdapter;

        public string FilePath
        {
            get { return _FilePath; }
            set { _FilePath = value; }
        }
        public bool IsAdapter
        {
            get { return _IsAdapter; }
            set { _IsAdapter = value; }
        }

        /// <summary>
        /// Calling this() zeroes both fields first, which a struct needs before its property
        /// setters can run.
        /// </summary>
        internal LoadedFilePathInfo( string path, bool accelerator )
            : this()
        {
            FilePath = path;
            IsAdapter = accelerator;
        }

        /// <summary>
        /// IsAdapter stays false, matching a default instance.
        /// </summary>
        internal LoadedFilePathInfo( string path )
            : this()
        {
            FilePath = path;
            IsAdapter = false;
        }
    }
}
