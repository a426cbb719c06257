using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class XDIFObjectBase_GetTypeDescription
    {
        /// <summary>
        /// Returns a human-readable type description for the target object (See overload for plural version)
        /// </summary>
        public static string GetTypeDescription(this IXDIFObjectBase target)
        {
            return GetTypeDescription(target, false);
        }

        /// <summary>
        /// Returns a human-readable type description for the target object
        /// </summary>
        /// <param name="target">The object on which to return the type description</param>
        /// <param name="plural">if true, the returned string will be pluralized; otherwise, it will be singular.</param>
        public static string GetTypeDescription(this IXDIFObjectBase target, bool plural)
        {
            // The lookup key is the runtime class name, with "s" added for the plural form. For
            // example, a plural Table looks up "Tables".
            string result = target.GetType().Name;
            if (plural)
            {
                result += "s";
            }

            try
            {
                // The localised string replaces the key only when the lookup succeeds.
                result = ResourceHelper.GetString("InsightStrings", result);
            }
            catch (System.IO.IOException ex)
            {
                // An IOException during resource lookup is swallowed, and the untranslated class
                // name is returned. Other exceptions still propagate.
                ProjectData.SetProjectError(ex);
                var exception = ex;
                ProjectData.ClearProjectError();
            }

            return result;
        }
    }
}
