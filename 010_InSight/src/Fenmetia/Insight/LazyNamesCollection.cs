/*
 * Wraps another names collection and memoises what it returns. The count, each name fetched by
 * position or by name string, the application and the parent are read from the wrapped collection
 * once and then served from fields and dictionaries. Adding and removing go through to the wrapped
 * collection and then invalidate the count and the position cache, so later reads fetch fresh
 * values. Enumeration and the index-enumerable members run through the same caching count and
 * indexer, and disposal is passed on to the wrapped collection.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Fenmetia.Insight
{

    internal class LazyNamesCollection
        : Interfaces.Excel.INames,
            Interfaces.Excel.IIndexEnumerable<Interfaces.Excel.IName>
    {
        /// <summary>
        /// Position-keyed cache; it is emptied whenever the collection changes, because a position
        /// may then hold a different name.
        /// </summary>
        private readonly Dictionary<int, Interfaces.Excel.IName> _indexDictionary;
        /// <summary>
        /// Name-keyed cache using default string equality, so two lookups that differ only in case
        /// are fetched and stored as separate entries.
        /// </summary>
        private readonly Dictionary<string, Interfaces.Excel.IName> _nameDictionary;
        private readonly Interfaces.Excel.INames _names;
        /// <summary>
        /// -1 marks the count as not yet read; any other value is the count last taken from the
        /// wrapped collection.
        /// </summary>
        private int _count;
        private Interfaces.Excel.IApplication _application;
        private object _parent;
        private bool disposedValue;

        internal LazyNamesCollection(Interfaces.Excel.INames names)
        {
            _indexDictionary = new Dictionary<int, Interfaces.Excel.IName>();
            _nameDictionary = new Dictionary<string, Interfaces.Excel.IName>();
            _count = -1;
            _names = names;
        }

        internal new Interfaces.Excel.IApplication Application
        {
            get
            {
                // A null from the wrapped object is not kept, so the next read asks the wrapped
                // object again.
                if (_application == null)
                {
                    _application = ((Interfaces.Excel.IExcelObject)_names).Application;
                }

                return _application;
            }
        }

        internal Interfaces.Excel.IName Add(
            string name,
            object refersTo = null,
            bool visible = true,
            object macroType = null,
            object shortcutKey = null,
            object category = null,
            object nameLocal = null,
            object refersToLocal = null,
            object categoryLocal = null,
            object refersToR1C1 = null,
            object refersToR1C1Local = null)
        {
            var result = _names.Add(name, refersTo, visible, macroType, shortcutKey, category, nameLocal, refersToLocal, categoryLocal, refersToR1C1, refersToR1C1Local);
            // This runs after the wrapped collection has already added the name. An entry cached
            // under the same name string is replaced; the cache lookup is case-sensitive and
            // ordinal.
            _nameDictionary[name] = result;
            // An existing name is replaced rather than added, so the count and the index cache
            // are read again from the wrapped collection.
            _count = -1;
            _indexDictionary.Clear();
            return result;
        }

        Interfaces.Excel.IName Interfaces.Excel.INames.Add(string name, object refersTo, bool visible, object macroType, object shortcutKey, object category, object nameLocal, object refersToLocal, object categoryLocal, object refersToR1C1, object refersToR1C1Local)
        {
            return Add(name, refersTo, visible, macroType, shortcutKey, category, nameLocal, refersToLocal, categoryLocal, refersToR1C1, refersToR1C1Local);
        }

        internal Interfaces.Excel.INames Clone()
        {
            // The copy wraps a clone of the wrapped collection and starts with empty caches and an
            // unknown count, sharing nothing with this instance.
            return new LazyNamesCollection(_names.Clone());
        }

        Interfaces.Excel.INames Interfaces.Excel.INames.Clone()
        {
            return Clone();

        }

        internal new int Count
        {
            get
            {
                if (_count == -1)
                {
                    _count = _names.Count;
                }

                return _count;
            }
        }

        internal new Interfaces.Excel.IName this[int index]
        {
            get
            {
                // The first read of a position asks the wrapped collection; later reads of that
                // position return the stored object until Add or RemoveAt clears this cache.
                if (!_indexDictionary.ContainsKey(index))
                {
                    _indexDictionary.Add(index, _names[index]);
                }

                return _indexDictionary[index];
            }
        }

        internal new Interfaces.Excel.IName this[string name]
        {
            get
            {
                // A name fetched here stays cached until Add stores a new object under the same
                // string or RemoveAt evicts it by the removed item's Name.
                if (!_nameDictionary.ContainsKey(name))
                {
                    _nameDictionary.Add(name, _names[name]);
                }

                return _nameDictionary[name];
            }
        }

        internal new object Parent
        {
            get
            {
                if (_parent == null)
                {
                    _parent = _names.Parent;
                }

                return _parent;
            }
        }

        internal void RemoveAt(int index)
        {
            // The item is read before removal so its Name can evict the matching name-cache entry;
            // the whole index cache is dropped because positions after the removed one may now map
            // to other items.
            var name = _names[index];
            _indexDictionary.Clear();
            _nameDictionary.Remove(name.Name);
            _names.RemoveAt(index);
            _count = -1;
        }

        void Interfaces.Excel.INames.RemoveAt(int index)
        {
            RemoveAt(index);
        }

        internal IEnumerator<Interfaces.Excel.IName> GetEnumerator()
        {
            // The enumerator is handed this wrapper rather than the wrapped collection, so
            // whatever it reads goes through the caches here.
            return new Interfaces.Excel.IndexEnumerator<Interfaces.Excel.IName>(this);
        }

        IEnumerator<Interfaces.Excel.IName> IEnumerable<Interfaces.Excel.IName>.GetEnumerator()
        {
            return GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        object ICloneable.Clone()
        {
            return Clone();
        }

        #region IDisposable Support
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated calls do nothing; the wrapped collection is disposed only
            // when disposing is true.
            if (!disposedValue)
            {
                if (disposing)
                {
                    ((IDisposable)_names).Dispose();
                }
            }
            disposedValue = true;
        }

        internal void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        void IDisposable.Dispose()
        {
            Dispose();
        }
        #endregion

        /// <summary>
        /// These explicit members route to the caching Count and int indexer above.
        /// </summary>
        int Interfaces.Excel.IIndexEnumerable<Interfaces.Excel.IName>.Count => Count;
        Interfaces.Excel.IName Interfaces.Excel.IIndexEnumerable<Interfaces.Excel.IName>.this[int index] => this[index];
        /// <summary>
        /// Passed straight to the wrapped collection; the local caches and cached count are left
        /// unchanged.
        /// </summary>
        void Interfaces.Excel.IExcelEnumerable<Interfaces.Excel.IName>.Dispose(bool keepItems)
        {
            ((Interfaces.Excel.IExcelEnumerable<Interfaces.Excel.IName>)_names).Dispose(keepItems);
        }
    }
}
