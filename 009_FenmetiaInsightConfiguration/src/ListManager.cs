using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel.Description;
using System.Windows.Forms;
using System.Data;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Holds the named lists in one static collection shared across the add-in.
    /// </summary>
    public sealed class ListManager
    {
        static ListManager()
        {
            _Lists = new NamedConfigurationNodeCollection<List>();
        }

        private ListManager()
        {
        }

        private static NamedConfigurationNodeCollection<List> _Lists = null;
        public static NamedConfigurationNodeCollection<List> Lists
        {
            get 
            {
                return ListManager._Lists;
            }
            set
            {
                ListManager._Lists = value;
            }
        }

        public static void LoadFromConfigurationManager()
        {
            // Replaces the contents from ConfigurationManager. Lists that are not present in the
            // configuration are dropped.
            ListManager.Lists.Clear();
            ListManager.Lists.AddRange(ConfigurationManager.Instance.ListInfos, true);
        }

        /// <summary>
        /// Clears the error status from all lists.
        /// </summary>
        public static void ClearErrorFlags()
        {
            foreach (List list in ListManager.Lists)
            {
                // Marks every list as valid again, so that a fresh validation pass starts from a
                // clean state.
                list.IsValid = true;
            }
        }

        /// <summary>
        /// Returns all lists that do not have a category defined.
        /// </summary>
        /// <returns></returns>
        public static IEnumerable<List> GetListsWithoutCategory()
        {
            return ListManager.Lists.Where(item => string.IsNullOrWhiteSpace(item.CategoryName));
        }

        /// <summary>
        /// Returns the list by the specified name or NULL if not found.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public static List GetList(string name)
        {
            // Looks up by the current name first. Former names are only searched when that lookup
            // returns null.
            List output = ListManager.Lists[name];

            if (output == null)
            {
                // If several lists carry the same former name, the first one in collection order
                // is returned.
                output = ListManager.Lists.FirstOrDefault(l => l.PreviousNames != null && l.PreviousNames.Contains(name));
            }

            return output;
        }
    }
}
