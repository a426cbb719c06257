/*
 * Stores one exception per item. ThrowForItem fetches the stored exception, by default removes the
 * entry so it is not thrown again later, and then throws it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace Fenmetia.Insight.Configuration
{
    public class ExceptionDictionary<T> : Dictionary<T, Exception>
    {
        public ExceptionDictionary()
        {
        }

        public void ThrowForItem(T item)
        {
            this.ThrowForItem(item, true);
        }

        public void ThrowForItem(T item, bool @remove)
        {
            var ex = this[item];
            if (@remove)
            {
                this.Remove(item);
            }
            throw ex;
        }

    }
}
