/*
 * A cloneable collection of sort entries, where Clone walks the items in order and builds a new
 * collection from newly made SortItem objects.
 */
using System;
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{
    public class SortItemCollection : QueryItemCollection<SortItem>, ICloneable
    {
        public SortItemCollection(IEnumerable<SortItem> sortItems) : base(sortItems) { }
        public SortItemCollection() : base() { }

        public object Clone()
        {
            var items = new List<SortItem>();
            using (var enumerator = this.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    var item = enumerator.Current;
                    // Each copy is rebuilt from Column, Path and Sort, so the clone never shares
                    // SortItem objects with the original.
                    var newItem = new SortItem(item.Column, item.Path, item.Sort);
                    items.Add(newItem);
                }
            }

            return new SortItemCollection(items);
        }
    }
}
