using System;
using OADate = System.Globalization.CultureInfo;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Provides methods for converting a DateTime to a valid Excel DateTime.
    /// </summary>
    public static class Date_ToExcelDate
    {
        /// <summary>
        /// Converts a DateTime to an Excel serial date number
        /// </summary>
        /// <param name="target">Target Date.</param>
        /// <returns>An integer representing the date</returns>
        public static int ToExcelDate(this DateTime target)
        {
            return checked(target.Subtract(new DateTime(1900, 1, 1)).Days + 2);
        }

        public static string ToInvariantString(this DateTime target)
        {
            return target.ToString(OADate.InvariantCulture);
        }
    }
}
