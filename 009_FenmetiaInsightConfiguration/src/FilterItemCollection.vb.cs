using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    public partial class FilterItemCollection : QueryItemCollection<FilterItem>, ICloneable
    {
        public FilterItemCollection(IEnumerable<FilterItem> filterItems)
            : base(filterItems)
        {
        }

        public FilterItemCollection()
        {
        }

        /// <summary>
        /// Builds new FilterItem objects from column, alias, path and filter operation only; any
        /// other state of the items is not copied.
        /// </summary>
        public object Clone()
        {
            var tempItems = new List<FilterItem>();
            foreach (var qItem in this)
            {
                FilterItem newItem = new FilterItem(qItem.Column, qItem.ColumnAlias, qItem.Path, qItem.FilterOperation);
                tempItems.Add(newItem);
            }

            return new FilterItemCollection(tempItems);
        }

        /// <summary>
        /// Null and empty aliases match each other; returns the first match or null.
        /// </summary>
        public override FilterItem GetByColumnAlias(string columnAlias)
        {
            return this.Where((item) => (item.ColumnAlias ?? string.Empty) == (columnAlias ?? string.Empty)).FirstOrDefault();
        }
    }

}
