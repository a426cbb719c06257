/*
 * Filters a set of parameters down to those whose prefixed name appears as a whole word in the
 * text of a query's snippets.
 */
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{

  internal static class IEnumerable_OfParameter
  {

    /// <summary>
    /// Takes the snippets from the query and the prefix from the connection's data provider; a
    /// query with no snippets yields an empty list.
    /// </summary>
    internal static IList<Parameter> GetParametersUsedBySnippets(this IEnumerable<Parameter> target, Query query, Connection connection)
    {
      if (query.Snippets != null)
      {
        return GetParametersUsedBySnippets(target, query.Snippets, connection.DataProvider.ParameterPrefix);
      }
      else
      {
        return new List<Parameter>();
      }
    }

    // Returns only the parameters from target that are used by a query
    internal static IList<Parameter> GetParametersUsedBySnippets(this IEnumerable<Parameter> target, IEnumerable<SnippetInfo> snippets, string parameterPrefix)
    {
      List<SnippetTextInfo> textInfos = new List<SnippetTextInfo>();
      List<Parameter> result = new List<Parameter>();

      // Each snippet can carry a single text, a list of texts, or both, and all of them are
      // searched.
      foreach (SnippetInfo si in snippets)
      {
        if (si.SnippetText != null) textInfos.Add(si.SnippetText);
        if (si.SnippetTexts != null) textInfos.AddRange(si.SnippetTexts);
      }

      foreach (Parameter p in target)
      {
        string parameterName = p.Name;

        foreach (SnippetTextInfo textInfo in textInfos)
        {
          // The Contains test skips the pattern match for texts lacking the prefixed name; the
          // trailing \b keeps parameter Id with prefix @ from matching text that holds only
          // @IdList.
          if (!string.IsNullOrWhiteSpace(textInfo.Text) && textInfo.Text.Contains(parameterPrefix + parameterName)
              && String_MatchesAny.CompiledRegexMatch(textInfo.Text, parameterPrefix + parameterName + "\\b"))
          {
            result.Add(p);
            // Stops at the first matching text, so each parameter is added once, in the order of
            // target.
            break;
          }
        }
      }

      return result;
    }

  }
}
