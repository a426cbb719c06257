/*
 * Keeps a list of named configuration nodes together with a name-to-node dictionary, so exact-name
 * lookups avoid scanning the list. The insert, replace, remove and clear overrides keep the
 * dictionary in step with the list. InsertItem indexes a name only if that name is not indexed
 * yet. Removal and replacement re-point an entry at the first node left with that name.
 * Deduplicate folds extension nodes into same-named nodes and throws when plain nodes repeat a
 * name.
 */
#region
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Fenmetia.Insight;
#endregion

namespace Fenmetia.Insight.Configuration
{
	public class NamedConfigurationNodeCollection<T> : ConfigurationNodeCollection<T> where T : NamedConfigurationNode
	{
		// Fields            
		private Dictionary<string, T> _index;

		// Properties            
		protected IDictionary<string, T> Index
		{
			get
			{
				return _index;
			}
		}

		// Constructors            
		public NamedConfigurationNodeCollection(IConfigurationNode parent) : base(parent)
		{
			_index = new Dictionary<string, T>();
		}

		public NamedConfigurationNodeCollection() : base()
		{
			_index = new Dictionary<string, T>();
		}

		public NamedConfigurationNodeCollection(IEnumerable<T> collection)
		{
			_index = new Dictionary<string, T>();
			AddRange(collection, true);
		}

		// Methods            
		internal void Deduplicate()
		{
			List<string> duplicates = new List<string>();
			int index;
			// Walks backwards so RemoveAt only shifts items that have already been visited; an
			// item counts as a duplicate when its name is indexed at an earlier position.
			for (index = base.Count - 1; index >= 0; index = checked(index - 1))
			{
				T item = base[index];
				if (!string.IsNullOrWhiteSpace(item.Name))
				{
					int otherIndex = IndexOf(item.Name);
					if (otherIndex < index)
					{
						T otherNode = base[otherIndex];
						// An extension item is merged into the earlier node and dropped. For list
						// [A(ext), B, A], the A at 2 absorbs A(ext), replaces it at 0, and is
						// removed from 2.
						if (item.Extension)
						{
							otherNode.MergeWith(item);
							base.RemoveAt(index);
						}
						else if (otherNode.Extension)
						{
							item.MergeWith(otherNode);
							base[otherIndex] = item;
							base.RemoveAt(index);
						}
						else
						{
							if (!duplicates.Contains(item.Name))
							{
								duplicates.Add(item.Name);
							}
						}
					}
				}
			}
			if (duplicates.Any())
			{
				// Builds the label from the element type name with "Info" stripped, then
				// pluralised.
				string itemName = typeof(T).Name.Replace("Info", "");
				itemName = StringHelper.Pluralise(itemName);
				string errorMessage = "The following " + itemName + " were specified more than once: \r\n";
				foreach (string name in duplicates)
				{
					errorMessage = errorMessage + "\r\n" + name;
				}
				throw new InsightException(errorMessage);
			}
		}

		/// <summary>
		/// Re-indexes both names once a node in the list has taken the new name.
		/// </summary>
		internal void HandleItemRename(string oldName, string newName)
		{
			if (oldName != null)
			{
				_index.Remove(oldName);
				// The entry moves to the first remaining node still carrying the old name, if one
				// exists.
				this.IndexFirstNamed(oldName);
			}
			if (newName != null)
			{
				this.IndexFirstNamed(newName);
			}
		}

		protected override void ClearItems()
		{
			this._index.Clear();
			base.ClearItems();
		}

		protected override void RemoveItem(int index)
		{
			Contract.Requires((index >= 0) && (index < Count));
			// The name is read before removal so that a later node with the same name can take
			// over the index entry.
			string name = base[index].Name;
			this._index.Remove(name);
			base.RemoveItem(index);
			this.IndexFirstNamed(name);
		}

		/// <summary>
		/// Points the index entry of the name at the first node left with that name, if any.
		/// </summary>
		private void IndexFirstNamed(string name)
		{
			T remaining = this.FirstOrDefault(i => i.Name == name);
			if (remaining != null)
			{
				this._index[name] = remaining;
			}
		}

		protected override void InsertItem(int index, T item)
		{
			Contract.Requires((index >= 0) && (index <= Count));
			base.InsertItem(index, item);
			// An existing entry is kept, so a later same-named node stays in the list but is not
			// indexed.
			if (item.Name != null && !_index.ContainsKey(item.Name))
			{
				_index.Add(item.Name, item);
			}
		}

		protected override void SetItem(int index, T item)
		{
			Contract.Requires((index >= 0) && (index < Count));
			string oldName = null;
			if (index < base.Count)
			{
				oldName = base[index].Name;
			}
			// Both names are re-indexed after the swap, so neither entry is left pointing at the
			// replaced node.
			base.SetItem(index, item);
			if (oldName != null)
			{
				this._index.Remove(oldName);
				this.IndexFirstNamed(oldName);
			}
			if (item.Name != null)
			{
				this.IndexFirstNamed(item.Name);
			}
		}

		public T this[string name]
		{
			get
			{
				T i = default(T);
				// Null or empty names give default(T) without touching the dictionary.
				if (!string.IsNullOrEmpty(name))
				{
					_index.TryGetValue(name, out i);
				}
				return i;
			}
		}

		public int IndexOf(string name)
		{
			var m = this[name];
			if (m != null)
			{
				return base.IndexOf(m);
			}
			else
			{
				return -1;
			}
		}

		public T this[string name, bool caseSensitive]
		{
			get
			{
				var n = name;
				T o = default(T);
				if (n != null)
				{
					if (caseSensitive)
					{
						_index.TryGetValue(n, out o);
					}
					else
					{
						// Case-insensitive lookup scans a list snapshot and returns the first
						// match in list order, not the indexed node.
						StringComparison os = StringHelper.GetOrdinalComparison(caseSensitive);
						o = this.ToList().Find(i => string.Equals(i.Name, n, os));
					}
				}
				return o;
			}
		}

		public bool Contains(string name)
		{
			if (name != null)
			{
				return _index.ContainsKey(name);
			}
			else
			{
				return false;
			}
		}

		public bool Contains(string name, bool caseSensitive)
		{
			if (caseSensitive)
			{
				return Contains(name);
			}
			else
			{
				return this.IndexOf(name, caseSensitive) != -1;
			}
		}

		public int IndexOf(string name, bool caseSensitive)
		{
			var m = this[name, caseSensitive];
			if (m != null)
			{
				return base.IndexOf(m);
			}
			else
			{
				return -1;
			}
		}

		public bool Remove(string name, bool caseSensitive)
		{
			bool r = false;
			var m = this[name, caseSensitive];
			if (m != null)
			{
				// The entry is removed under the node's actual name, which may differ in case from
				// the requested name.
				_index.Remove(m.Name);
				r = base.Remove(m);
			}
			return r;
		}

		public IEnumerable<string> ItemNames
		{
			get
			{
				// Names are yielded lazily in list order, including nulls and repeats.
				return this.Select(item => (NamedConfigurationNode)item).Select(item => item.Name);
			}
		}

		protected int GetInsertPosition(NamedConfigurationNode item)
		{
			// Returns the position of the first node whose Order is at least the item's Order. For
			// orders [1, 5, 9], an item with Order 5 gets 1. int.MaxValue is returned when the
			// item's Order is int.MaxValue, the list is empty, or no node qualifies.
			int result = int.MaxValue;
			if (item.Order < int.MaxValue && this.Any())
			{
				int top = checked(base.Count - 1);
				int i = 0;
				while (i <= top)
				{
					if (base[i].Order >= item.Order)
					{
						result = i;
						break;
					}
					checked
					{
						i++;
					}
				}
			}
			return result;
		}
	}
}
