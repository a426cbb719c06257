/*
 * A list of query items with lookups by path and by column alias, removal of items repeating a
 * path, and creation of column aliases not yet used in the list. DeDuplicate relies on GetByPath
 * returning the first item with a given path.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration {
	public partial class QueryItemCollection<T> : List<T> where T : QueryItem {
		public QueryItemCollection(IEnumerable<T> queryItems)
			: base(queryItems) { }

		public QueryItemCollection() { }

		public IEnumerable<IDBColumn> GetDBColumns() {
			return this.Select(item => item.Column);
		}

		public void DeDuplicate() {
			// Walking backwards keeps indexes valid after RemoveAt. An item is removed only when
			// an earlier item has the same path, so the first copy stays. Skipped and function
			// items are never removed.
			for (int i = Count - 1; i >= 0; i -= 1) {
				if (!this[i].IsSkipped && !this[i].IsFunction && !ReferenceEquals(GetByPath(this[i].PathStr), this[i])) {
					RemoveAt(i);
				}
			}
		}

		public IEnumerable<string> GetColumnAliases() {
			return this.Select(item => (QueryItem)item).Select(item => item.ColumnAlias);
		}

		public string GetUnqiueColumnAlias(QueryItem queryItem) {
			string alias = queryItem.ColumnAlias;
			// A trailing " (X)", where X is the alias of the last path element, is stripped before
			// counting.
			if (queryItem.Path.Count() > 0 && alias.EndsWith(" (" + queryItem.Path.Last().Alias + ")")) {
				alias = alias.Substring(0, alias.Length - (" (" + queryItem.Path.Last().Alias + ")").Length);
			}
			IEnumerable<QueryItem> items = this;
			int count = items.Count(item => item.ColumnAlias.Equals(alias));
			// E.g. one existing "Amount" gives count 1 and the candidate "Amount 2". If that is
			// taken, the loop tries "Amount 2", "Amount 3" and so on.
			string aliasNamed = alias + (count > 0 ? " " + (count + 1) : string.Empty);
			count = 0;
			while (items.Any(item => item.ColumnAlias.Equals(aliasNamed))) {
				count += 1;
				aliasNamed = alias + " " + (count + 1);
			}
			// For paths longer than one element, the " (X)" suffix is added again and numbered
			// until unused, e.g. "Amount 2 (Orders)".
			if (queryItem.Path.Count() > 1) {
				aliasNamed = aliasNamed + " (" + queryItem.Path.Last().Alias + ")";
				count = 0;
				while (items.Any(item => item.ColumnAlias.Equals(aliasNamed))) {
					count += 1;
					aliasNamed = alias + " " + (count + 1) + " (" + queryItem.Path.Last().Alias + ")";
				}
			}
			return aliasNamed;
		}
		
		public T GetByPath(string path) {
			// A null path and a null PathStr both compare as empty, ordinal and case-sensitive.
			return this.Where(item => String.CompareOrdinal(item.PathStr ?? string.Empty, path ?? string.Empty) == 0).Select(item => item).FirstOrDefault();
		}

		public T GetByPath(string path, bool caseSensitive) {
			return this.Where(item => item.PathStr.Equals(path, StringHelper.GetOrdinalComparison(caseSensitive))).Select(item => item).FirstOrDefault();
		}

		public virtual T GetByColumnAlias(string columnAlias) {
			return this.GetByColumnAlias(columnAlias, true);
		}

		public virtual T GetByColumnAlias(string columnAlias, bool caseSensitive) {
			// Matches the alias of the item's Column, not the item's ColumnAlias.
			return this.Where(item => item.Column.Alias.Equals(columnAlias, StringHelper.GetOrdinalComparison(caseSensitive))).FirstOrDefault();
		}

		public bool Contains(QueryItem item, QueryItemComparer comparer) {
			return this.Cast<QueryItem>().ToList().Contains(item, comparer);
		}
	}
}
