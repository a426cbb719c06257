using System;
using System.Globalization;
using OADate = System.Globalization.CultureInfo;

namespace Fenmetia.Insight.Configuration
{
    public static class String_ToInteger
    {
        public static int ToInteger(this string target)
        {
            int result;

            if (!int.TryParse(target, out result))
            {
                if (!int.TryParse(target, NumberStyles.Float, OADate.InvariantCulture, out result))
                {
                    throw new FormatException(string.Format("Version string '{0}' is not in the expected format.", target));
                }
            }

            return result;
        }
        /// <summary>
        /// Try to convert to an integer against the invariant culture.
        /// If the value cannot be determined, then attempt to use the current culture.
        /// </summary>
        /// <param name="target"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        public static bool TryToInteger(this string target, ref int result)
        {
            if (!int.TryParse(target, NumberStyles.Float, OADate.InvariantCulture, out result))
            {
                return int.TryParse(target, out result);
            }

            return true;
        }
    }
}
