using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class String_DoubleDoubleQuotes
    {
        /// <summary>
        /// Returns a copy of the string where all existing double quotes are replaced with a pair of double quotes
        /// </summary>
        /// <param name="target">A string that represents the original string</param>
        public static string DoubleDoubleQuotes(this string target)
        {
            // Escapes quotes by doubling them. For example, a"b becomes a""b. This reverses
            // SingulariseDoubleQuotes. A null target throws.
            target = target.Replace("\"", "\"\"");
            return target;
        }
    }
}
