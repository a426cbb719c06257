/*
 * A named collection of Relationship nodes, with lookups by table names and key columns or by
 * display name, removal of the relationships that start at a given table, and XML export limited
 * to chosen tables. Each lookup scans the whole collection in enumeration order. FindByTableName
 * feeds RemoveByTableName. Each call takes a case-sensitivity flag that is turned into the
 * comparison used for names.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace Fenmetia.Insight.Configuration
{
    public class RelationshipCollection : NamedConfigurationNodeCollection<Relationship>
    {
        public RelationshipCollection() { }
        public RelationshipCollection(IConfigurationNode parent) : base(parent) { }

        public IList<Relationship> GetRelationships(string fromDBTable, IEnumerable<string> fromKeys, string toDBTable, IEnumerable<string> toKeys, bool caseSensitive)
        {
            DebugUtilities.Requires<ArgumentException>(!String.IsNullOrWhiteSpace(fromDBTable), "fromDBTable is missing");
            DebugUtilities.Requires<ArgumentException>(!String.IsNullOrWhiteSpace(toDBTable), "toDBTable is missing");
            var comparison = caseSensitive.GetOrdinalComparison();
            var comparer = caseSensitive.GetOrdinalComparer();
            List<Relationship> matches = new List<Relationship>();
            foreach (var item in this)
            {
                // A match needs both table names equal and both key lists equal item by item in
                // the same order, so keys [A, B] do not match [B, A].
                if (item.FromObjectName.Equals(fromDBTable, comparison) &&
                    item.ToObjectName.Equals(toDBTable, comparison) &&
                    (item.FromDBColumns.ItemNames.SequenceEqual(fromKeys, comparer)) &&
                    (item.ToDBColumns.ItemNames.SequenceEqual(toKeys, comparer))
                   )
                {
                    matches.Add(item);
                }
            }

            return matches;
        }

        public Relationship GetByDisplayName(string displayName, bool caseSensitive)
        {
            foreach (var item in this)
            {
                // Relationships with a null display name are skipped. The first match wins, and
                // null is returned when none matches.
                var dispName = item.GetDisplayName(true);
                if (dispName != null && dispName.Equals(displayName, caseSensitive.GetOrdinalComparison()))
                {
                    return item;
                }
            }
            return null;
        }

        public void RemoveByTableName(string tableName, bool caseSensitive)
        {
            var toRemove = this.FindByTableName(tableName, caseSensitive);
            // The query is lazy, so every ElementAtOrDefault call runs it again on the shrinking
            // collection. Going from the last match down keeps each index valid: with three
            // matches, indexes 2, 1 and 0 each still point at a remaining match.
            int index = toRemove.Count() - 1;
            while (index >= 0)
            {
                this.Remove(toRemove.ElementAtOrDefault(index));
                --index;
            }
        }

        private IEnumerable<Relationship> FindByTableName(string tableName, bool caseSensitive)
        {
            var comparison = caseSensitive.GetOrdinalComparison();
            // Only the source table is compared, so relationships that merely point to this table
            // are kept.
            return this.Where(item => item.FromObjectName.Equals(tableName, comparison));
        }

        /// <summary>
        /// Gets the XML element of the joins.
        /// </summary>
        /// <param name="doc">The doc.</param>
        public XmlElement GetXMLElement(XmlDocument doc, IEnumerable<string> selectedTables)
        {
            var relationships = doc.CreateElement("Relationships");
            foreach (var item in this)
            {
                // A relationship is exported only if both of its tables are in selectedTables, and
                // this test has no case-sensitivity option. If nothing qualifies, an empty
                // Relationships element is returned.
                if(selectedTables.Contains(item.FromObjectName) && selectedTables.Contains(item.ToObjectName))
                {
                    relationships.AppendChild(item.GetXMLElement(doc));
                }
            }
            
            return relationships;
        }
    }
}
