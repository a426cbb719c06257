using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class String_SingulariseDoubleQuotes
    {
        /// <summary>
        /// Returns a copy of the string where all double quote pairs are replaced with a single instance
        /// </summary>
        /// <param name="target">A string that represents the original string</param>
        public static string SingulariseDoubleQuotes(this string target)
        {
            // Each pair of double quotes becomes one. For example, a""b becomes a"b, and """"
            // becomes "". A null target throws.
            target = target.Replace("\"\"", "\"");
            return target;
        }
    }
}
