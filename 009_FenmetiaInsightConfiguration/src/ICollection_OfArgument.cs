/*
 * Rewrites each argument whose value is a collection so that the value becomes an object array
 * holding each distinct element once; values that are not collections are left alone.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{

  public static class ICollection_OfArgument
  {

    /// <summary>
    /// Modifies the supplied collection's argument values to be unique arrays
    /// </summary>
    /// <param name="target"></param>
    public static void DistinctArrayValues(this ICollection<IArgument> target)
    {
      Contract.Requires(target != null);
      foreach (IArgument arg in target)
      {
        ICollection collection = arg.Value as ICollection;
        // Distinct uses default equality, so an int[] {1, 1, 2} becomes the object[] {1, 2}.
        if (collection != null) arg.Value = (from value in collection.Cast<object>() select value).Distinct().ToArray();
      }
    }

  }
}
