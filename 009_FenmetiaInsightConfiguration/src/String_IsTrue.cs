using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class String_IsTrue
    {
        /// <summary>
        /// Returns a Boolean specifying if the input string parses as the Boolean value true.
        /// Any string that cannot be parsed as a Boolean is treated as false.
        /// </summary>
        public static bool IsTrue(this string target)
        {
            // Parsing follows bool.TryParse, so "True" and " true " count as true. Null, empty,
            // "1" and "yes" give false.
            if (bool.TryParse(target, out var result))
            {
                return result;
            }
            else
            {
                return false;
            }
        }
    }
}
