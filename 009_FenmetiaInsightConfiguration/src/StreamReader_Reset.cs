/*
 * Reads once so CurrentEncoding reflects detection, rewinds the seekable stream, then returns a
 * fresh reader using that encoding.
 */
using System.IO;

namespace Fenmetia.Insight.Configuration
{
    internal static class StreamReader_Reset
    {
        public static StreamReader Reset(this StreamReader target)
        {
            target.Read();
            target.BaseStream.Position = 0;
            target = new StreamReader(target.BaseStream, target.CurrentEncoding, false);

            return target;
        }
    }
}
