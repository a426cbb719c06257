/*
 * Reads the database and schema names of a metadata item, strips them from its name, and gathers
 * the metadata objects of the whole subtree beneath it.
 */
using System.Collections.Generic;
using System.Linq;
using ActiveDatabaseSoftware.ActiveQueryBuilder;

namespace Fenmetia.Insight.Configuration
{

  public static class MetaDataItem_Extensions
  {

    public static string DataBaseName(this MetadataItem target)
    {
      return target.Database?.Name;
    }

    public static string SchemaName(this MetadataItem target)
    {
      return target.Schema?.Name;
    }

    public static string ShortName(this MetadataItem target)
    {
      string result = target.Name;
      // Replace removes every occurrence, so "Sales.dbo.Orders" with database Sales and schema dbo
      // gives "Orders".
      if (!string.IsNullOrWhiteSpace(target.DataBaseName())) result = result.Replace(target.DataBaseName() + ".", "");
      if (!string.IsNullOrWhiteSpace(target.SchemaName())) result = result.Replace(target.SchemaName() + ".", "");
      return result;
    }

    public static IEnumerable<MetadataObject> GetAllChildMetadataObjects(this MetadataItem target)
    {
      IEnumerable<MetadataObject> result = target.Items.Objects;
      foreach (MetadataItem item in target.Items)
      {
        // Union drops duplicates and runs lazily, so the chain of unions is only walked when the
        // result is enumerated.
        result = result.Union(item.GetAllChildMetadataObjects());
      }
      return result;
    }

  }

}
