using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{

  public static class Array_OfNamedConfigurationNode_Order
  {
    /// <summary>
    /// Returns the instances of NamedConfigurationNode ordered by the value of their Order property.
    /// Items that do not specify a value for the Order property are ordered by their index
    /// in the existing order.
    /// </summary>
    /// <returns>Ordered Array</returns>
    public static T[] Order<T>(this IEnumerable<T> target) where T : NamedConfigurationNode
    {
      Contract.Requires(target != null, "target for Order should not be nothing");

      List<T> sortedList = new List<T>(target);
      // int.MaxValue means no order was set; such items take their list index as key, so index 2
      // and an explicit Order of 2 end up in one group.
      var lookup = target.ToLookup(c => c.Order == int.MaxValue ? sortedList.IndexOf(c) : c.Order, c2 => c2);

      sortedList.Clear();
      // Items within a group keep their input order.
      foreach (IGrouping<int, T> g in lookup.OrderBy(grp => grp.Key))
      {
        sortedList.AddRange(g);
      }

      return sortedList.ToArray();
    }
  }
}
