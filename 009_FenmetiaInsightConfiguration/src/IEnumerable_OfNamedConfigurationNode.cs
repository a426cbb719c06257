/*
 * Merges two lists of named configuration nodes into one array, matching nodes by exact name.
 * Target nodes whose names do not appear in mergeItems are added first, in the order produced by
 * Array_OfNamedConfigurationNode_Order.Order. Each merge item then either merges into a clone of
 * the same-named target node, or is inserted among the results by its Order. A matched target node
 * is cloned before MergeWith is called, so the merge is applied to the clone and not to that
 * target node. Unmatched merge items are placed in the result as they are.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class IEnumerable_OfNamedConfigurationNode
    {
        /// <summary>
        /// Returns an instance of IList(Of T) which arranges the source node and merge node in those collections
        /// </summary>
        public static IList<T> MergeWith<T>(this IEnumerable<T> target, IEnumerable<T> mergeItems) where T : NamedConfigurationNode
        {
            Contract.Requires(target is not null, "target for MergeWith should not be nothing");
            Contract.Requires(mergeItems is not null, "mergeItems parameter of MergeWith should not be nothing");

            var result = new List<T>();  // store results here

            // Null inputs are handled here as well as by the Requires calls. A null target yields
            // a copy of mergeItems, and when both are null the result is an empty array.
            if (target is not null && mergeItems is not null)
            {
                var targetItems = Array_OfNamedConfigurationNode_Order.Order(target);

                // add items from target that are NOT in mergeItems
                foreach (var item in targetItems)
                {
                    // CompareString with false is a binary, case-sensitive comparison, so "Id" and
                    // "ID" count as different nodes. Target nodes skipped here come back through
                    // case 1 below, merged with their counterpart.
                    if (!mergeItems.Any(i => Operators.CompareString(i.Name, item.Name, false) == 0))
                    {
                        result.Add(item);
                    }
                }

                foreach (var mw in mergeItems)
                {
                    T src = null;
                    int index;

                    // The search walks target in its own sequence, not the ordered targetItems. So
                    // index is the node's position in target, and that position is reused as the
                    // insert point in result.
                    var loopTo = target.Count() - 1;
                    for (index = 0; index <= loopTo; index++)
                    {
                        if (Operators.CompareString(target.ElementAtOrDefault(index).Name, mw.Name, false) == 0)
                        {
                            src = target.ElementAtOrDefault(index);
                            break;
                        }
                    }

                    if (src is not null) // case 1, merge items for same node
                    {
                        var toMerge = (T)src.Clone();
                        toMerge.MergeWith(mw);
                        if (index < result.Count)
                        {
                            result.Insert(index, toMerge);
                        }
                        else
                        {
                            result.Add(toMerge);
                        }
                    }
                    else // case 2, overlay/append items where target node doesn't exist
                    {
                        // find the insert point (first node with a greater node order)
                        var loopTo1 = result.Count - 1;
                        for (index = 0; index <= loopTo1; index++)
                        {
                            // handle undefined order
                            var currentOrder = result[index].Order;
                            // A node with Order Int32.MaxValue has no defined order, so its
                            // 1-based position stands in for it. Example: result orders [1,
                            // MaxValue, 5] with mw.Order 3. Index 0 gives 1, index 1 gives 2, and
                            // index 2 gives 5, which is greater than 3, so mw goes in at index 2.
                            int mergeOrder;
                            if (currentOrder == Int32.MaxValue)
                            {
                                mergeOrder = index + 1;
                            }
                            else
                            {
                                mergeOrder = currentOrder;
                            }

                            // Equal orders do not stop the scan, so a new node goes after existing
                            // nodes that have the same order.
                            if (mergeOrder > mw.Order)
                            {
                                break;
                            }
                        }

                        // insert the node OR
                        // Add it if there are no greater nodes found
                        if (index < result.Count)
                        {
                            result.Insert(index, mw);
                        }
                        else
                        {
                            result.Add(mw);
                        }
                    }
                }
            }
            else if (mergeItems is not null)
            {
                result.AddRange(mergeItems);
            }

            // The caller receives an array, so the returned IList is fixed-size, and calling Add
            // or Remove on it throws NotSupportedException.
            return result.ToArray();
        }
    }
}
