/*
 * Holds the tables of a configuration node and finds one by schema, table name and alias, or by a
 * schema-qualified name with a supplied comparer. The lookups built from name parts sort the
 * matches and take the first, so ties are broken by schema, table name and alias. The lookups are
 * not broken by list order. It also writes chosen tables to a DataTables element and lists table
 * names by wildcard, by an explicit list, or all of them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Text.RegularExpressions;

namespace Fenmetia.Insight.Configuration {
	public class DBTableCollection : NamedConfigurationNodeCollection<DBTable> {
		public DBTableCollection() {}
		public DBTableCollection(INamedConfigurationNode parent)
			: base(parent) { }

		internal DBTable this[string schemaName, string tableName, string tableAlias] {
			get {
				// A schema alone can't select a table; at least a table name or an alias is
				// needed.
				if (string.IsNullOrWhiteSpace(tableName) && string.IsNullOrWhiteSpace(tableAlias)) {
					return null;
				}
				else {
					// Empty arguments act as wildcards. Null table fields compare as empty
					// strings, and matching is ordinal and case-sensitive.
					return this.Where(table => (string.IsNullOrEmpty(schemaName) || String.CompareOrdinal(table.Schema ?? string.Empty, schemaName) == 0)
						&& (string.IsNullOrEmpty(tableName) || String.CompareOrdinal(table.TableName ?? string.Empty, tableName) == 0)
						&& (string.IsNullOrEmpty(tableAlias) || String.CompareOrdinal(table.Alias ?? string.Empty, tableAlias) == 0))
						.OrderBy(table => table.Schema)
						.ThenBy(table => table.TableName)
						.ThenBy(table => table.Alias).FirstOrDefault();
				}
			}
		}
		
        internal DBTable this[string schemaName, string tableName, bool caseSensitive] {
			get {
				// Here the table name is required and the schema is optional.
				if (string.IsNullOrWhiteSpace(tableName)) {
					return null;
				}
				StringComparison comparison = StringHelper.GetOrdinalComparison(caseSensitive);
				// OrderByDescending on a bool puts virtual tables ahead of non-virtual ones with
				// the same name.
				return this.Where(table => (string.IsNullOrEmpty(schemaName) || String.Equals(table.Schema, schemaName, comparison)) && String.Equals(table.TableName, tableName, comparison))
										.OrderByDescending(table => table.IsVirtualTable)
										.ThenBy(table => table.Schema)
										.ThenBy(table => table.TableName)
										.ThenBy(table => table.Alias).FirstOrDefault();
			}
		}
		public DBTable this[string qualifiedTableName, TableNameStringComparer comparer] {
			get {
				// A null schema gives ".Name", because concatenation treats null as empty. The
				// first match in collection order wins.
				return this.Where(table => comparer.Equals(table.Schema + "." + table.TableName, qualifiedTableName)).FirstOrDefault();
			}
		}
		public XmlElement GetXMLElement(XmlDocument doc, IEnumerable<string> chosenTables, bool extension) {
			XmlElement tables = doc.CreateElement("DataTables");
			XmlElement t = tables;
			foreach (DBTable tbl in this) {
				// Selection uses TableName, not Name, and the extension flag is passed to each
				// table.
				if (chosenTables.Contains(tbl.TableName)) {
					t.AppendChild(tbl.GetXMLElement(doc, extension));
				}
			}
			t = null;
			return tables;
		}
		public IEnumerable<string> GetTableNames(BuildModelType searchType, string pattern) {
			List<string> tableNames = new List<string>();
			foreach (DBTable currentTable in this) {
				if (searchType == BuildModelType.Wildcard) {
					// The pattern is converted to a regex for each table and matched against Name.
					string regex = RegexHelper.WildcardToRegex(pattern);
					if (Regex.IsMatch(currentTable.Name, regex)) {
						tableNames.Add(currentTable.Name);
					}
				}
				else if (searchType == BuildModelType.Table) {
					// The pattern is a colon-separated list of exact names compared ordinally,
					// e.g. "Orders:Customers" selects tables named Orders and Customers.
					if (pattern.Split(':').Any(tableName => String.CompareOrdinal(tableName ?? string.Empty, currentTable.Name ?? string.Empty) == 0)) {
						tableNames.Add(currentTable.Name);
					}
				}
				else {
					// Any other search type returns every table's name.
					tableNames.Add(currentTable.Name);
				}
			}
			return tableNames;
		}
	}
}
