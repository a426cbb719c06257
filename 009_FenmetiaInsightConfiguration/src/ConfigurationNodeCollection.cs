/*
 * Holds configuration child nodes in a Collection<T> that is itself a configuration node, so it
 * sits between a parent node and its items in the tree. The parent is held weakly. Items added
 * through Add or AddRange get this collection as their parent unless the caller opts out. Examples
 * and Remarks are read from the parent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using System.Collections.ObjectModel;

namespace Fenmetia.Insight.Configuration
{
    public class ConfigurationNodeCollection<T> : Collection<T>, IConfigurationNode where T : ConfigurationNode
    {
        /// <summary>
        /// A weak reference keeps the collection from holding its parent alive; Parent yields null
        /// once the target is gone or when none was set.
        /// </summary>
        private WeakReference<IConfigurationNode> _parent;

        public ConfigurationNodeCollection(IConfigurationNode parent)
        {
            _parent = new WeakReference<IConfigurationNode>(null);
            _parent.SetTarget(parent);
        }

        public ConfigurationNodeCollection()
        {
            _parent = new WeakReference<IConfigurationNode>(null);
        }

        /// <summary>
        /// Collection&lt;T&gt; wraps the given list directly, so later changes to it show through;
        /// these items do not get this collection as their parent.
        /// </summary>
        protected ConfigurationNodeCollection(IList<T> collection)
            : base(collection)
        {
            _parent = new WeakReference<IConfigurationNode>(null);
        }

        /// <summary>
        /// ToList copies the sequence into a list that this collection owns.
        /// </summary>
        protected ConfigurationNodeCollection(IEnumerable<T> collection)
            : base(collection.ToList())
        {
            _parent = new WeakReference<IConfigurationNode>(null);
        }

        protected internal IConfigurationNode Parent
        {
            get
            {
                IConfigurationNode target = null;
                _parent.TryGetTarget(out target);

                return target;
            }
        }

        IConfigurationNode IConfigurationNode.Parent
        {
            get { return Parent; }
        }

        /// <summary>
        /// Returns default(T0) when the parent is absent or collected; otherwise the result of the
        /// lookup from the live parent is cast to T0.
        /// </summary>
        public T0 GetParent<T0>() where T0 : IConfigurationNode
        {
            var returnValue = default(T0);
            if (Parent != null)
            {
                returnValue = (T0)ConfigurationNode.GetParent(typeof(T0), Parent);
            }
            return returnValue;
        }

        public ExampleInfo[] Examples
        {
            get
            {
                // Needs a live parent, and reads through Parent on every access.
                return Parent.Examples;
            }
        }

        public RemarkInfo[] Remarks
        {
            get
            {
                return Parent.Remarks;
            }
        }

        public virtual void Add(T item, bool setParent = true)
        {
            if (setParent)
            {
                // The parent is set before the base Add, so the item already points at this
                // collection once it is stored.
                item.SetParent(this);
            }
            base.Add(item);
        }

        public virtual void AddRange(IEnumerable<T> collection, bool setParent = true)
        {
            // A null collection adds nothing.
            if (collection != null)
            {
                foreach (T item in collection)
                {
                    if (setParent)
                    {
                        item.SetParent(this);
                    }
                    base.Add(item);
                }
            }
        }
    }//ConfigurationNodeCollection
}
