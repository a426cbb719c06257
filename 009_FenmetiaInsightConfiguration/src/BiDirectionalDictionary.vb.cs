/*
 * Keeps a one-to-one mapping between two value types by holding a forward dictionary and a reverse
 * dictionary that mirror each other. Add, both Remove methods and Clear change the two maps
 * together, so each first value pairs with exactly one second value and the reverse. Lookups go
 * through whichever map is keyed by the known side. Count, enumeration, CopyTo and the ICollection
 * Contains read only the forward map.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    public partial class BiDirectionalDictionary<TFirst, TSecond> : ICollection<KeyValuePair<TFirst, TSecond>>
    {

        /// <summary>
        /// Forward map, and the source for Count, enumeration and copying.
        /// </summary>
        private Dictionary<TFirst, TSecond> firstToSecond;
        private Dictionary<TSecond, TFirst> secondToFirst;

        public BiDirectionalDictionary()
        {
            firstToSecond = new Dictionary<TFirst, TSecond>();
            secondToFirst = new Dictionary<TSecond, TFirst>();
        }

        public void Add(TFirst first, TSecond second)
        {
            DebugUtilities.Requires<ArgumentNullException>(first != null);
            DebugUtilities.Requires<ArgumentNullException>(second != null);

            // Both duplicate checks run before either map is written, so a rejected pair leaves
            // the maps unchanged: after Add("a", 1), a call to Add("b", 1) throws for second and
            // "b" is never stored in the forward map.
            if (firstToSecond.ContainsKey(first))
            {
                throw new ArgumentException("Duplicate Key", "first");
            }
            if (secondToFirst.ContainsKey(second))
            {
                throw new ArgumentException("Duplicate Key", "second");
            }
            firstToSecond.Add(first, second);
            secondToFirst.Add(second, first);
        }

        public TSecond GetByFirst(TFirst first)
        {
            // The dictionary indexer throws KeyNotFoundException when first is absent.
            return firstToSecond[first];
        }

        public TFirst GetBySecond(TSecond second)
        {
            return secondToFirst[second];
        }

        public TSecond this[TFirst key]
        {
            get
            {
                return firstToSecond[key];
            }
        }

        public bool ContainsFirst(TFirst item)
        {
            return firstToSecond.ContainsKey(item);
        }

        public bool ContainsSecond(TSecond item)
        {
            return secondToFirst.ContainsKey(item);
        }

        public bool RemoveByFirst(TFirst item)
        {
            // The paired value is read first because it is needed to clear the reverse entry once
            // the forward one is gone; an absent item throws KeyNotFoundException here, before
            // anything is removed.
            TSecond secondItem = this.firstToSecond[item];
            if (this.firstToSecond.Remove(item))
            {
                return this.secondToFirst.Remove(secondItem);
            }
            return false;
        }

        public bool RemoveBySecond(TSecond item)
        {
            // Resolves the first value from the reverse map so the forward entry can be removed by
            // its key; an absent item throws KeyNotFoundException before either map changes.
            TFirst firstItem = this.secondToFirst[item];
            if (this.firstToSecond.Remove(firstItem))
            {
                return this.secondToFirst.Remove(item);
            }
            return false;
        }

        void ICollection<KeyValuePair<TFirst, TSecond>>.Add(KeyValuePair<TFirst, TSecond> item)
        {
            this.Add(item.Key, item.Value);
        }

        public void Clear()
        {
            this.firstToSecond.Clear();
            this.secondToFirst.Clear();
        }

        bool ICollection<KeyValuePair<TFirst, TSecond>>.Contains(KeyValuePair<TFirst, TSecond> item)
        {
            // Matches on the key alone; the pair's value is not compared.
            return this.firstToSecond.ContainsKey(item.Key);
        }

        void ICollection<KeyValuePair<TFirst, TSecond>>.CopyTo(KeyValuePair<TFirst, TSecond>[] array, int arrayIndex)
        {
            Contract.Requires(array != null);
            Contract.Requires(arrayIndex >= 0);
            Contract.Requires(arrayIndex <= array.Length - ((ICollection<KeyValuePair<TFirst, TSecond>>)this).Count);

            // ToArray snapshots the forward pairs in enumeration order, then copies them into
            // array starting at arrayIndex.
            this.firstToSecond.ToArray().CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get
            {
                return this.firstToSecond.Count;
            }
        }

        bool ICollection<KeyValuePair<TFirst, TSecond>>.IsReadOnly
        {
            get
            {
                return false;
            }
        }

        bool ICollection<KeyValuePair<TFirst, TSecond>>.Remove(KeyValuePair<TFirst, TSecond> item)
        {
            if (this.firstToSecond.Remove(item.Key))
            {
                return this.secondToFirst.Remove(item.Value);
            }
            return false;
        }

        IEnumerator<KeyValuePair<TFirst, TSecond>> IEnumerable<KeyValuePair<TFirst, TSecond>>.GetEnumerator()
        {
            return this.firstToSecond.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return ICollection_GetEnumerator();
        }
    }//BiDirectionalDictionary
}
