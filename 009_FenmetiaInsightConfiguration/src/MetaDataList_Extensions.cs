/*
 * Finds metadata items by matching a name against either an item's short or full name, and lists
 * the names of a metadata list's items.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using ActiveDatabaseSoftware.ActiveQueryBuilder;

namespace Fenmetia.Insight.Configuration
{
  public static class MetaDataList_Extensions
  {

    public static MetadataField GetFieldByName(this MetadataList target, string name)
    {
      return target.Fields.GetItemByName(name);
    }

    public static MetadataField GetFieldByName(this MetadataList target, string name, bool caseSensetive)
    {
      return target.Fields.GetItemByName(name, caseSensetive);
    }

    /// <summary>
    /// Without a flag, matching is case-sensitive.
    /// </summary>
    public static T GetItemByName<T>(this IEnumerable<T> target, string name) where T : MetadataItem
    {
      return target.GetItemByName(name, true);
    }

    public static T GetItemByName<T>(this IEnumerable<T> target, string name, bool caseSensetive) where T : MetadataItem
    {

      Contract.Requires(target != null);
      Contract.Requires(name != null);

      StringComparison comparison = StringHelper.GetOrdinalComparison(caseSensetive);

      foreach (T item in target)
      {
        // Returns the first item whose Name or NameFull equals name, so a short name and a fully
        // qualified name both find the item; null means no match.
        if (name.Equals(item.Name, comparison) || name.Equals(item.NameFull, comparison))
        {
          return item;
        }
      }
      return null;
    }

    public static IEnumerable<string> GetFieldNames(this MetadataList target)
    {
      // The query casts each element of the list to MetadataItem before reading its name.
      return from MetadataItem f in target select f.Name;
    }

  }
}
