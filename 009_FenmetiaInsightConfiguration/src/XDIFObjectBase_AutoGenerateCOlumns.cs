/*
 * Decides whether a drilldown or a table auto-generates its columns, by parsing its
 * AutoGenerateColumns text as a Boolean. Any other object gives false.
 */
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class XDIFObjectBase_AutoGenerateCOlumns
    {
        public static bool AutoGenerateColumns(this IXDIFObjectBase target)
        {
            bool isSet = false;

            if (target is IDrilldown drilldown)
            {
                if (!bool.TryParse(((IDrilldown)target).AutoGenerateColumns, out isSet))
                {
                    // When the text does not parse, a drilldown gives true only if it defines no
                    // columns.
                    isSet = drilldown.Columns is null || !drilldown.Columns.Any();
                }
            }
            else if (target is ITable table)
            {
                if (!bool.TryParse((table).AutoGenerateColumns, out isSet))
                {
                    isSet = true; // default
                }
            }

            return isSet;
        }
    }
}
