/*
 * Holds the columns of a configuration node, finds one column by name and alias with ordinal
 * matching, and writes the columns as a DataColumns XML element.
 */
using System;
using System.Linq;
using System.Xml;

namespace Fenmetia.Insight.Configuration {
	public class DBColumnCollection : NamedConfigurationNodeCollection<DBColumn> {
		public DBColumnCollection() { }
		public DBColumnCollection(IConfigurationNode parent)
			: base(parent) {}

		internal DBColumn this[string columnName, string columnAlias] {
			get {
				return this[columnName, columnAlias, true];
			}
		}

		/// <summary>
		/// A null or empty name or alias matches any column. The alias matches either Alias or
		/// OriginalAlias. The first match in collection order is returned, or null if none matches.
		/// </summary>
		internal DBColumn this[string columnName, string columnAlias, bool caseSensitive] {
			get {
				// Look in Column.Name or Column.Alias for a match, since columnName might be null but columnAlias might match a column in the model
				return this.Where(column => (string.IsNullOrEmpty(columnName) || column.Name.Equals(columnName, StringHelper.GetOrdinalComparison(caseSensitive))) 
											&& (string.IsNullOrEmpty(columnAlias) || column.Alias.Equals(columnAlias, StringHelper.GetOrdinalComparison(caseSensitive)) || columnAlias.Equals(column.OriginalAlias, StringHelper.GetOrdinalComparison(caseSensitive)))).FirstOrDefault();
			}
		}
		public XmlElement GetXMLElement(XmlDocument doc, bool loadedOnly) {
			XmlElement columns = doc.CreateElement("DataColumns");

			foreach (DBColumn c in this) {
				// When loadedOnly is true, only columns whose IsFromXMLModel is false are written;
				// otherwise every column is.
				if (!c.IsFromXMLModel | !loadedOnly) {
					columns.AppendChild(c.GetXMLElement(doc));
				}
			}

			return columns;
		}
		public DBColumn GetColumnByAlias(string columnAlias) {
			// Case-sensitive lookup with no name filter.
			return this[null, columnAlias];
		}
	}
}
