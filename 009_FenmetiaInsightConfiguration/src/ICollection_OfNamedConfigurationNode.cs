using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{

  public static class ICollection_OfNamedConfigurationNode
  {

    public static void AddOrReplaceItems<T>(this ICollection<T> target, IEnumerable<T> mergeItems) where T : NamedConfigurationNode
    {

      Contract.Requires(target != null);

      // Items are merged into existing nodes with the same name (where possible)
      // or added in if a matching node is not found

      if (mergeItems != null)
      {
        foreach (T item in mergeItems)
        {
          T itemToMerge = item;

          // Null and empty names count as equal, so all unnamed items merge into the first unnamed
          // target item.
          T matchingElement = (from opItem in target where (opItem.Name ?? string.Empty) == (itemToMerge.Name ?? string.Empty) select opItem).FirstOrDefault();

          if (matchingElement != null)
          {
            matchingElement.MergeWith(item);

          }
          else
          {
            // An added item is matched by later merge items of the same name.
            target.Add(item);

          }
        }
      }

    }

  }
}
