using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class String_RemoveDoubleQuotes
    {
        /// <summary>
        /// Returns a copy of the string where all double quotes are removed
        /// </summary>
        /// <param name="target">A string that represents the original string</param>
        public static string RemoveDoubleQuotes(this string target)
        {
            // Strips every double quote, whether doubled or single. For example, "a""b" becomes
            // ab.
            target = target.Replace("\"", string.Empty);
            return target;
        }
    }
}
