using System;
using System.Collections;
using System.Linq;
using System.Text;

namespace Fenmetia.Insight.Configuration
{

    /// <summary>
    /// Extends the IEnumerable interface to support building a comma-delimited string from the items in the list/array
    /// </summary>
    public static class IEnumerable_ToCSVString
    {
        /// <summary>
        /// Compiles the target into a comma-delimited string.
        /// </summary>
        /// <param name="target">The source list/array to process</param>
        /// <param name="wrapStringInQuotes">Determines whether string items are surrounded by quotation marks (") (Optional. Default is False.)</param>
        /// <param name="maxLength">The maximum length of the returned string. Once the target string reaches this length, processing stops. (Optional. Default is Int32.MaxValue)</param>
        public static string ToCSVString(this IEnumerable target, bool wrapStringInQuotes = false, Int32 maxLength = Int32.MaxValue, string separator = ", ", string nullText = "Nothing", IFormatProvider formatProvider = null)
        {
            var sb = new StringBuilder();
            foreach (var item in target)
            {
                string sItem;
                if (item == null)
                {
                    sItem = nullText ?? string.Empty;
                }
                else if (wrapStringInQuotes && item is string)
                {
                    //always quote the strings. When List and Arrays are serialized to xml, they will be placed inside a single value, 
                    //so you would have no way of know where one string stops in the xml and another begins
                    //(and Add() will throw an exception about missing a comma, even if there was no comma used as a delimiter)
                    //quote them all!

                    sItem = "\"" + String_DoubleDoubleQuotes.DoubleDoubleQuotes((string)item) + "\"";
                }
                else
                {
                    sItem = item is IFormattable ? ((IFormattable)item).ToString(null, formatProvider) : item.ToString();
                }

                if (sb.Length + sItem.Length > maxLength)
                {
                    //everything beyond the max length is truncated
                    break;
                }
                else
                {
                    sb.Append(sItem);
                    sb.Append(separator);
                }
            }

            if (sb.Length >= separator.Length && separator.Length > 0)
            {
                //remove the last ,
                sb.Remove(sb.Length - separator.Length, separator.Length);
            }
            //end if

            return sb.ToString();
        }
    }
}
