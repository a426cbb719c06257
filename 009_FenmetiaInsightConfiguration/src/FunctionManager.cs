/*
 * Keeps one static, shared list of Function entries that LoadFromConfigurationManager refills from
 * ConfigurationManager.Instance.FunctionInfos; FormatStringManager reads it through Functions to
 * spot formulas that begin with a function name followed by "(". Lookups by position or by name
 * return null instead of throwing when nothing matches.
 */
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Static Collection Of Function Info.
    /// </summary>
    public sealed class FunctionManager
    {
        /// <summary>
        /// Instance For the collection Of column types.
        /// </summary>
        private static NamedConfigurationNodeCollection<Function> _Functions = new NamedConfigurationNodeCollection<Function>();

        private FunctionManager()
        {
        }

        /// <summary>
        /// Gets the List Of functions.
        /// </summary>
        /// <returns>A list of Functions.</returns>
        public static IList<Function> Functions
        {
            get
            {
                // Returns the shared collection itself, so changes made through this list are seen
                // by every caller.
                return _Functions;
            }
        }

        public static void LoadFromConfigurationManager()
        {
            // Clearing first means a reload replaces the list instead of adding to what an earlier
            // load put there.
            _Functions.Clear();
            _Functions.AddRange(ConfigurationManager.Instance.FunctionInfos, true);
        }

        public static void ClearErrorFlags()
        {
            foreach (Function function in Functions)
            {
                function.IsValid = true;
            }
        }

        public static IEnumerable<string> GetFunctionNames()
        {
            return _Functions.ItemNames;
        }

        public static Function GetFunction(int index)
        {
            Function function = null;
            // The range is checked against the count of ConfigurationManager's FunctionInfos, so
            // an index of -1 or one past that count yields null.
            if (index >= 0 && index < ConfigurationManager.Instance.FunctionInfos.Count)
            {
                function = Functions[index];
            }
            return function;
        }

        public static Function GetFunction(string index)
        {
            Function function = null;
            if (_Functions.Contains(index, false))
            {
                function = _Functions[index, false];
            }

            return function;
        }
    }
}
