using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class Object_In
    {
        /// <summary>
        /// Determines if the target object is contained in the set of objects specified
        /// </summary>
        public static bool In<T>(this T target, IEnumerable<T> objects)
        {
            // Uses the default equality of each object, so boxed values compare by value. A null
            // objects argument throws.
            return objects.Contains(target);
        }

        public static bool In<T>(this T target, params T[] objects)
        {
            return In(target, (IEnumerable<T>)objects);
        }
    }
}
