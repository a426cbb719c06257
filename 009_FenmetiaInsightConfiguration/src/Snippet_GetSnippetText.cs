/*
 * Selects the snippet text that applies to a SnippetInfo for the current parameters. The
 * candidates are SnippetText followed by SnippetTexts, in their listed order. Candidates that
 * carry an ExpressionResult or a ParameterValue are tested in that order, and the first match is
 * returned. If none matches, the first candidate with neither condition is returned, or null when
 * there is no such candidate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class Snippet_GetSnippetText
    {
        public static SnippetTextInfo GetSnippetText(SnippetInfo target, IDataProvider provider, ParameterCollection parameters)
        {
            bool hasFilter;

            var resultSnippets = new List<SnippetTextInfo>();

            if (target.SnippetText is object)
            {
                resultSnippets.Add(target.SnippetText);
            }

            if (target.SnippetTexts is object)
            {
                resultSnippets.AddRange(target.SnippetTexts);
            }

            object expressionResult = null;
            object parameterValue = null;

            // The expression is evaluated once, using the provider's parameter prefix. When there
            // is no expression, expressionResult stays null.
            if (target.Expression is object)
            {
                hasFilter = false;
                var exp = new Expression(target.Expression);
                expressionResult = exp.GetResult(provider.ParameterPrefix, parameters);
            }

            var parameter = parameters[target.Parameter];
            if (parameter is object)
            {
                parameterValue = parameter.QueryValue;
            }

            // A candidate that has both conditions is tested only on its ExpressionResult.
            var subSnippet = resultSnippets.Where(st => st.ExpressionResult is object || st.ParameterValue is object).FirstOrDefault((st) =>
            {
                if (st.ExpressionResult is object)
                {
                    // Convert.ToString turns a null result into an empty string before the
                    // comparison with StringHelper.GetOrdinalComparison(false).
                    hasFilter = System.Convert.ToString(expressionResult).Equals(st.ExpressionResult, StringHelper.GetOrdinalComparison(false));
                }
                else if (st.ParameterValue is object)
                {
                    // An empty ParameterValue matches only a missing value, and "*" matches any
                    // present value.
                    if (parameterValue is null)
                    {
                        hasFilter = string.Compare(st.ParameterValue, "", false) == 0;
                    }
                    else if (string.Compare(st.ParameterValue, "*", false) == 0)
                    {
                        hasFilter = true;
                    }
                    else if (parameterValue is System.Collections.ICollection values)
                    {
                        // For a collection value, the candidate matches when any element, cast to
                        // string, fits the Like pattern. A binary compare makes Like
                        // case-sensitive: pattern "A*" matches "Alpha" but not "alpha".
                        hasFilter = (from string s in values
                                     where Operators.LikeString(s, st.ParameterValue, CompareMethod.Binary)
                                     select s).Any();
                    }
                    else
                    {
                        var sParameterValue = parameterValue as string;
                        if (sParameterValue is null)
                        {
                            hasFilter = st.ParameterValue.Equals(parameterValue);
                        }
                        else
                        {
                            hasFilter = Operators.LikeString(sParameterValue, st.ParameterValue, CompareMethod.Binary);
                        }
                    }
                }
                else
                {
                    hasFilter = true;
                }

                return hasFilter;
            });

            // Fallback is empty node
            var fallBackSnippet = resultSnippets.Where(st => st.ExpressionResult is null && st.ParameterValue is null).FirstOrDefault();

            return subSnippet ?? fallBackSnippet;
        }
    }
}
