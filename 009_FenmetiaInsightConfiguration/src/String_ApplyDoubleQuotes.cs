using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class String_ApplyDoubleQuotes
    {
        /// <summary>
        /// Returns a copy of the string in which all double quotes are doubled and the entire thing is enclosed in a new set of double quotes
        /// </summary>
        /// <param name="target">A string that represents the original string</param>
        public static string ApplyDoubleQuotes(this string target)
        {
            // Quotes are doubled before the outer pair is added, so the added pair is never
            // doubled. For example, a"b becomes "a""b".
            target = String_DoubleDoubleQuotes.DoubleDoubleQuotes(target);
            target = "\"" + target + "\"";
            return target;
        }
    }
}
