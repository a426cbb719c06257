/*
 * Produces a new QueryInfo that lays other over target. For each scalar property, other's value is
 * used when it is non-null, and target's otherwise; Extension is instead the & of both sides. Each
 * node collection (Parameters, Queries, Snippets, UsedTables) is merged by name through MergeWith
 * when both sides have one. Otherwise it is taken from whichever side has it, so the result may
 * hold the same array instance as an input. Neither input's properties are reassigned.
 */
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    internal static class QueryInfo_GetMergedQuery
    {
        public static QueryInfo GetMergedQuery(QueryInfo target, IQuery other)
        {
            // Both arguments are dereferenced unconditionally below, so neither may be null.
            DebugUtilities.Requires<ArgumentNullException>(target != null);
            DebugUtilities.Requires<ArgumentNullException>(other != null);

            var expression = new QueryInfo();
            var result = expression;

            result.AllowQueryEditing = other.AllowQueryEditing ?? target.AllowQueryEditing;
            result.Examples = other.Examples ?? target.Examples;
            // Extension does not let other override target; it combines both values with &.
            result.Extension = target.Extension & other.Extension;
            result.Name = other.Name ?? target.Name;
            result.QueryData = other.QueryData ?? target.QueryData;
            result.QueryText = other.QueryText ?? target.QueryText;
            result.Remarks = other.Remarks ?? target.Remarks;
            // When other has no parameters, target's are kept in result.Parameters.
            // The same applies to Queries, Snippets and UsedTables.
            if (other.Parameters is not null)
            {
                if (target.Parameters is null)
                    result.Parameters = other.Parameters;
                else
                {
                    // MergeWith keeps target nodes that other does not name, merges same-named
                    // nodes into clones of target's nodes, and places new nodes by Order. ToArray
                    // then copies its array result.
                    result.Parameters = IEnumerable_OfNamedConfigurationNode.MergeWith(target.Parameters, other.Parameters).ToArray();
                }
            }
            else
                result.Parameters = target.Parameters;

            if (other.Queries is not null)
            {
                if (target.Queries is null)
                {
                    result.Queries = other.Queries;
                }
                else
                {
                    result.Queries = IEnumerable_OfNamedConfigurationNode.MergeWith(target.Queries, other.Queries).ToArray();
                }
            }
            else
                result.Queries = target.Queries;

            if (other.Snippets is not null) // merge snippets
            {
                if (target.Snippets is null)
                {
                    result.Snippets = other.Snippets; // set result object's snippet property to other.Snippets array
                }
                else
                {
                    result.Snippets = IEnumerable_OfNamedConfigurationNode.MergeWith(target.Snippets, other.Snippets).ToArray();
                }
            }
            else
                result.Snippets = target.Snippets;

            if (other.UsedTables is not null)
            {
                if (target.UsedTables is null)
                {
                    result.UsedTables = other.UsedTables;
                }
                else
                {
                    result.UsedTables = IEnumerable_OfNamedConfigurationNode.MergeWith(target.UsedTables, other.UsedTables).ToArray();
                }
            }
            else
                result.UsedTables = target.UsedTables;

            return result;
        }
    }
}
