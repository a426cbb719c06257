using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class IEnumerable_Contains
    {
        /// <summary>
        /// Returns true if any items of a collection are found in this collection
        /// </summary>
        public static bool Contains<T>(this IEnumerable<T> target, IEnumerable<T> items)
        {
            // Stops at the first shared item, and returns false when items is empty. Each check
            // may enumerate target again, so the cost is target size times items size.
            foreach (var item in items)
            {
                if (target.Contains(item))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
