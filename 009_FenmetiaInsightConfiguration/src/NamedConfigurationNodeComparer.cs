using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    public class NamedConfigurationNodeComparer<T> : IComparer<T>, IEqualityComparer<T> where T : INamedConfigurationNode
    {
        #region Constructors
        public NamedConfigurationNodeComparer(){ }
        #endregion

        #region IComparer<INamedConfigurationNode Members
        /// <summary>
        /// Compares two <see cref="INamedConfigurationNode"/> objects. The return value is sorted accoring to
        /// the CompareTo method of the Name property.
        /// </summary>
        /// <returns>0 if both objects are equal else +1 or -1 depending on sort order of the Name property.</returns>
        public int Compare(T x, T y)
        {
            // Uses the culture-aware CompareTo of string, so the order follows the current culture
            // and not ordinal order.
            return x.Name.CompareTo(y.Name); // sort in ascending order.
        }
        #endregion

        #region IEqualityComparer<INamedConfigurationNode> Members
        bool System.Collections.Generic.IEqualityComparer<T>.Equals(T x, T y)
        {
            // An ordinal, case-sensitive match on Name, while Compare is culture-aware, so sorting
            // and equality can disagree on names that differ only in case or culture rules.
            return x.Name.Equals(y.Name);
        }

        int System.Collections.Generic.IEqualityComparer<T>.GetHashCode(T obj)
        {
            return obj.Name.GetHashCode();
        }
        #endregion
    }

    /// <summary>
    /// Class DrillDownComparer
    /// </summary>
    public class DrillDownComparer : IEqualityComparer<IDrilldown>
    {
        public DrillDownComparer()
        {
        }

        bool IEqualityComparer<IDrilldown>.Equals(IDrilldown x, IDrilldown y)
        {
            //Need to compare if the drill downs have the same name 
            bool returnVal;
            // A drill-down without a name never equals anything, not even itself.
            if (x.Name == null || y.Name == null)
            {
                returnVal = false;
            }
            else if (x.Name.Equals(y.Name))
            {
                // Only key columns are compared, in order. Each pair is checked with the default
                // equality of the column type.
                returnVal = x.Columns.Where(c => c.CompareType == CompareType.Key).
                                        SequenceEqual(y.Columns.Where(c => c.CompareType == CompareType.Key));
            }
            else
            {
                returnVal = false;
            }

            return returnVal;

        }

        int IEqualityComparer<IDrilldown>.GetHashCode(IDrilldown obj)
        {
            // Null and empty names share the hash 0. Those drill-downs are never equal, so this
            // only groups them together.
            if (string.IsNullOrEmpty(obj.Name))
            {
                return 0;
            }

            return obj.Name.GetHashCode();
        }
    };
}
