using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{

  public static class ICollection_AddRange
  {

    /// <summary>
    /// Extends the ICollection of T to support an AddRange() method
    /// </summary>
    public static void AddRange<T>(this ICollection<T> target, IEnumerable<T> toAdd)
    {
      // Items are added one at a time, so an exception part way through leaves the earlier items
      // added.
      foreach (T item in toAdd)
      {
        target.Add(item);
      }
    }

  }

}
