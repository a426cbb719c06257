/*
 * String extension methods that test whether text contains any, or all, of several substrings or
 * characters; the substring overloads return false for a null target.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    public static class String_Contains
    {
        public static bool Contains(this string target, string value, StringComparison comparison)
        {
            return (target != null) && target.IndexOf(value, comparison) >= 0;
        }

        public static bool Contains(this string target, IEnumerable<string> values)
        {
            // Uses the ordinal string.Contains, so matching is case-sensitive; an empty values
            // sequence gives false.
            return (target != null) && values.Where(value => target.Contains(value)).Any();
        }

        public static bool Contains(this string target, IEnumerable<string> values, StringComparison comparison)
        {
            return (target != null) && values.Where(value => target.Contains(value, comparison)).Any();
        }

        /// <summary>
        /// With IgnoreQuotedText, each double quote switches quoted mode and characters inside
        /// quotes are skipped. With IgnoreTextInDoubledQuotes, only two adjacent quotes switch it,
        /// so in a""b""c the b is skipped. Any other option never switches, so all characters are
        /// searched. target must not be null on these paths.
        /// </summary>
        public static bool Contains(this string target, IEnumerable<char> values, StringSearchOption stringSearchOption)
        {
            if (stringSearchOption == StringSearchOption.AllText)
            {
                return String_Contains.Contains(target, values.Select(value => value.ToString()));
            }

            char[] targetChars = target.ToCharArray();
            bool quoteSearchActive = false;
            bool isDoubledQuote = false;

            for (var i = 0; i <= targetChars.Length - 1; i++)
            {
                char currentChar = targetChars[i];
                if (currentChar.ToString() == "\"")
                {
                    if (stringSearchOption == StringSearchOption.IgnoreQuotedText ||
                        (stringSearchOption == StringSearchOption.IgnoreTextInDoubledQuotes && isDoubledQuote))
                    {
                        quoteSearchActive = !quoteSearchActive;
                        isDoubledQuote = false;
                    }
                    else
                    {
                        isDoubledQuote = true;
                    }
                }
                else
                {
                    isDoubledQuote = false;
                }
                if (!quoteSearchActive && values.Contains(currentChar)) return true;
            }
            return false;
        }

        public static bool ContainsAll(this string target, ICollection<string> values)
        {
            // Each entry counts separately, so duplicates must each match; an empty collection
            // gives true for a non-null target.
            return (target != null) && values.Where(value => target.Contains(value)).Count() == values.Count;
        }
    }
}
