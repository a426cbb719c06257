using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
  /// <summary>
  /// Extension methods for Array objects
  /// </summary>
  public static class Array_ToEnumerable
  {

    /// <summary>
    /// Converts an Array object into an IEnumerable object through LINQ
    /// </summary>
    public static System.Collections.IEnumerable ToEnumerable(this Array target)
    {
      return from item in target.Cast<object>() select item;
    }

    /// <summary>
    /// Converts an Array object into a typed IEnumerable object through LINQ
    /// </summary>
    public static IEnumerable<T> ToEnumerable<T>(this Array target)
    {
      // OfType silently drops elements that are not T, including nulls, so the result may be
      // shorter than the array.
      return (from item in target.Cast<object>() select item).OfType<T>();
    }

  }
}
