using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class IEnumerable_HasAtLeast
    {
        /// <summary>
        /// Determines whether the collection contains at least a specified number of elements
        /// </summary>
        public static bool HasAtLeast<T>(this IEnumerable<T> target, int amount)
        {
            bool result;

            // if collection does not require enumeration to determine count
            // use Count()
            if (target is System.Collections.ICollection)
            {
                result = target.Count() >= amount;
            }
            else
            {
                // The Take call will enumerate at most amount items into the query
                result = target.Take(amount).Count() == amount;
            }

            return result;
        }
    }
}
