using System;
using System.Globalization;
using OADate = System.Globalization.CultureInfo;

namespace Fenmetia.Insight.Configuration
{
    public static class String_ToDouble
    {
        public static double ToDouble(this string target)
        {
            bool tempvar;
            double result;

            if (!double.TryParse(target, NumberStyles.Float, OADate.InvariantCulture, out result))
            {
                tempvar = !double.TryParse(target, out result);
            }
            else
            {
                tempvar = false;
            }
            if (tempvar)
            {
                throw new FormatException("String '" + target + "' is not in the expected format.");
            }

            return result;
        }

        /// <summary>
        /// Try to convert to a double against the invariant culture.
        /// If the value cannot be determined, then attempt to use the current culture.
        /// </summary>
        /// <param name="target"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        public static bool TryToDouble(this string target, ref double result)
        {
            if (!double.TryParse(target, NumberStyles.Float, OADate.InvariantCulture, out result))
            {
                return double.TryParse(target, out result);
            }

            return true;
        }
    }
}
