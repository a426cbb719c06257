/*
 * Two comparers keyed only on the connection number: one orders ConnectionInfo items ascending by
 * that number, and the other treats Connection objects with equal numbers as the same item in
 * hashed collections.
 */
using System;
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Class AscendingConnectionComparer
    /// </summary>
    public class AscendingConnectionComparer : IComparer<ConnectionInfo>
    {
        public AscendingConnectionComparer()
        {
        }

        public int Compare(ConnectionInfo x, ConnectionInfo y)
        {
            return x.ConnectionNo.CompareTo(y.ConnectionNo);
        }
    };

    /// <summary>
    /// Class ConnectionComparer
    /// </summary>
    public class ConnectionComparer : IEqualityComparer<Connection>
    {
        public ConnectionComparer()
        {
        }

        public bool Equals(Connection x, Connection y)
        {
            return x.ConnectionNo.Equals(y.ConnectionNo);
        }

        public int GetHashCode(Connection obj)
        {
            // The number itself is the hash, so two connections that Equals accepts always get the
            // same hash.
            return obj.ConnectionNo;
        }
    };
}
