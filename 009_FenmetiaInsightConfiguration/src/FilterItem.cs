/*
 * Describes a query filter on a column reached through a table path. Each filter is a value-type
 * query item that also carries a comparison operator string, which defaults to "=" when none is
 * given.
 */
using System.Collections.Generic;
namespace Fenmetia.Insight.Configuration
{
    public class FilterItem : QueryItem
    {

        private string _FilterOperation;

        public string FilterOperation
        {
            get { return _FilterOperation; }
            set { _FilterOperation = value; }
        }

        public FilterItem(DBColumn column, IEnumerable<IDBTable> tablePath) : this(column, tablePath, "=")
        {
        }

        /// <summary>
        /// The operator text is stored exactly as passed, with no checks.
        /// </summary>
        public FilterItem(DBColumn column, IEnumerable<IDBTable> tablePath, string filterType)
            : base(QueryItemType.Value, column, tablePath)
        {
            FilterOperation = filterType;
        }

        public FilterItem(DBColumn column, string alias, IEnumerable<IDBTable> tablePath)
            : this(column, alias, tablePath, "=")
        {
        }

        public FilterItem(DBColumn column, string alias, IEnumerable<IDBTable> tablePath, string filterType)
            : base(QueryItemType.Value, column, alias, tablePath)
        {
            FilterOperation = filterType;
        }

    }

}
