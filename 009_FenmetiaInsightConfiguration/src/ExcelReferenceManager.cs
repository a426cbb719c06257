using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Handles parsing and resolving excel reference.
    /// </summary>
    public sealed partial class ExcelReferenceManager
    {
        // references a range of cells.
        private const string _referenceExpression = @"(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))";
        /// <summary>
        /// Whole columns such as A:A or
        /// $A:$B, and whole rows such as 1:1. Row numbers use only the digits 1 to 9.
        /// </summary>
        private const string _fullRowOrColumnExpression = @"(\$?([A-Za-z]+):\$?([A-Za-z]+))|(\$?([1-9]+):\$?([1-9]+))";

        // exclusively references a worksheet.
        private const string _worksheetExpression = @"'?(?<worksheet>.*)'?\!";

        // exclusively references a workbook.
        private const string _workbookExpression = @"'{0,1}\[(?<workbook>[^\]]*)\]";

        // Excel reference formatting 

        // A1 (excludes quoted text)
        // e.g. =A1+"A1:B2"
        private const string _unqualifiedReferenceExpression = @"\A(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))\Z";

        // Sheet1!A1 (excludes quoted text)
        // e.g. ='C:\[file]sheet'!A1
        // e.g. =Sheet1!A1
        // e.g. ='Sheet with space'!A1
        private const string _worksheetQualifiedReferenceExpression = @"\A'?(?<worksheet>.*)'?\!(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))\Z";
        /// <summary>
        /// Unanchored form of the workbook-qualified pattern, so it finds every [Book]Sheet!Range
        /// inside a longer formula.
        /// </summary>
        private const string _containsWorkbookQualifiedReferenceExpression = @"'{0,1}\[(?<workbook>[^\]]*)\]'?(?<worksheet>[^\[\]]*?)'?\!(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))";

        // [Test File.xls]Sheet1!A1 (excludes quoted text)
        // Sometimes excel excludes the quotes around [Test File.xls]
        // e.g. 'C:\[file]sheet'!A1
        // e.g. =[Test File.xls]Sheet1!A1
        // e.g. ='C:\Users\User\Desktop\[Test File.xls]Sheet1'!A1
        private const string _workbookQualifiedReferenceExpression = @"\A'{0,1}\[(?<workbook>[^\]]*)\]'?(?<worksheet>.*)'?\!(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))\Z";

        // !A1 (for declaring local worksheets)
        private const string _localReferenceExpression = @"\A!(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}(:\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4})?|\$?([A-Za-z]+):\$?([A-Za-z]+)|\$?([1-9][0-9]*):\$?([1-9][0-9]*))\Z";

        /// <summary>
        /// Skips text that is not a $, a quote or an operator, then any quoted runs, before the
        /// range group, so a reference is found after plain text and after quoted literals.
        /// </summary>
        private const string _containsReferenceExpression = @"[^$""" + ExcelOperatorsExpression + @"]*("""+"[^\"]+\")*[^$\"" + ExcelOperatorsExpression + @"]*(?<range>\$?[A-Z][A-Z]?\$?[0-9][0-9]{0,4}|\$?([A-Za-z]+):\$?([A-Za-z]+))|(\$?([1-9][0-9]*):\$?([1-9][0-9]*))";

        /// <summary>
        /// Escaped for use inside a regex character class. It must list the same operators, in the
        /// same order, as ExcelOperators below.
        /// </summary>
        public const string ExcelOperatorsExpression = "&" + @"\+" + @"\-" + @"\*" + @"\/" + @"\%" + @"\^" + @"\=" + @"\<" + @"\>" + @"\(" + @"\)";
        public const string ExcelOperators = "&" + "+" + "-" + "*" + "/" + "%" + "^" + "=" + "<" + ">" + "(" + ")";

        private ExcelReferenceManager()
        {
        }

        /// <summary>
        /// Returns the current reference string had the current file name references left out.
        /// e.g. [File.xls]Sheet1!A1 becomes A1
        /// e.g. [File.xls]Sheet1!$A$1:$A$2 becomes $A$1:$A$2
        /// </summary>
        /// <returns></returns>
        public static string DeQualifyReference(string refText, bool userFriendly = false)
        {
            if (string.IsNullOrEmpty(refText))
            {
                return refText;
            }

            // Uses the active workbook and sheet, so the result depends on what is active in Excel
            // at the time of the call.
            string fileReference = "[" + ExcelProviders.Application.ActiveWorkbook.Name + "]";
            string sheetReference = ExcelProviders.Application.ActiveSheet.Name;

            string result = refText.ToString();

            result = result.Replace(fileReference, "");
            // Plain text replacement, so the sheet name is removed wherever it appears in the
            // string, not only before a '!'.
            result = result.Replace(sheetReference, "");
            // Removing the sheet name from a quoted name such as 'Sheet 1'!A1 leaves an empty pair
            // of quotes, which is dropped here.
            result = result.Replace("''", "");

            if (userFriendly)
            {
                // Drops the '!' left behind once the qualifiers are removed, so
                // [File.xls]Sheet1!A1 becomes A1 rather than !A1.
                result = result.TrimStart('!');
            }

            return result;
        }

        /// <summary>
        /// Returns the current reference string qualified with current file name references.
        /// e.g. A1 becomes [File.xls]Sheet1!A1 
        /// e.g. A1:A2 becomes [File.xls]Sheet1!A1:A2
        /// e.g. $A$1:$A$2 becomes [File.xls]Sheet1!$A$1:$A$2
        /// e.g. $A$1 becomes [File.xls]Sheet1!$A$1
        /// </summary>
        /// <returns></returns>
        public static string FullyQualifyReference(string refText)
        {
            if (string.IsNullOrEmpty(refText))
            {
                return refText;
            }

            string output = string.Empty;
            string remaining = refText;
            string processed = string.Empty;

            bool isWithinQuotes = false;

            // Splits the text at each double quote. Only the segments outside quotes are
            // qualified, so literal text such as "A1" is left untouched.
            for (int i = 0; i < remaining.Length; i++)
            {
                if (remaining[i].ToString() == @"""")
                {
                    if (!isWithinQuotes)
                    {
                        // The text collected since the last quote is unquoted here, so the
                        // references in it get the local '!' prefix before it is appended to the
                        // output.
                        foreach (string reference in ExcelReferenceManager.GetReferences(processed))
                        {
                            // Skips empty captures, and occurrences that already follow a '!'
                            // or sit inside a longer reference.
                            if (!string.IsNullOrEmpty(reference))
                            {
                                processed = ExcelReferenceManager.PrefixReference(processed, reference, "!");
                            }
                        }
                    }

                    // The segment being flushed ends just before this quote. The quote itself is
                    // added below and starts the next segment.
                    output += processed;
                    processed = string.Empty;
                    isWithinQuotes = !isWithinQuotes;
                }

                processed += remaining[i];
            }

            // Handles the trailing segment after the last quote. If the quotes are unbalanced,
            // that tail is treated as quoted and left unchanged.
            if (!isWithinQuotes)
            {
                foreach (string reference in ExcelReferenceManager.GetReferences(processed))
                {
                    if (!string.IsNullOrEmpty(reference))
                    {
                        processed = ExcelReferenceManager.PrefixReference(processed, reference, "!");
                    }
                }
            }

            output += processed;

            return output;
        }

        /// <summary>
        /// Returns the current reference string qualified with current file name references.
        /// e.g. A1 becomes 'worksheetName'!A1 
        /// e.g. A1:A2 becomes 'worksheetName'!A1:A2
        /// e.g. $A$1:$A$2 becomes 'worksheetName'!$A$1:$A$2
        /// e.g. $A$1 becomes 'worksheetName'!$A$1
        /// </summary>
        /// <returns></returns>
        public static string FullyQualifyReference(string refText, string worksheetName)
        {
            if (string.IsNullOrEmpty(refText))
            {
                return refText;
            }

            string output = string.Empty;
            string remaining = refText;
            string processed = string.Empty;

            bool isWithinQuotes = false;

            for (int i = 0; i < remaining.Length; i++)
            {
                if (remaining[i].ToString() == @"""")
                {
                    if (!isWithinQuotes)
                    {
                        foreach (string reference in ExcelReferenceManager.GetReferences(processed))
                        {
                            if (!string.IsNullOrEmpty(reference))
                            {
                                // Adds the sheet prefix as 'worksheetName'!. The quotes are always
                                // added, so names with spaces stay valid in formulas.
                                processed = ExcelReferenceManager.PrefixReference(processed, reference, "'" + worksheetName + "'!");
                            }
                        }
                    }

                    output += processed;
                    processed = string.Empty;
                    isWithinQuotes = !isWithinQuotes;
                }

                processed += remaining[i];
            }

            if (!isWithinQuotes)
            {
                foreach (string reference in ExcelReferenceManager.GetReferences(processed))
                {
                    // Empty range captures are skipped, since replacing an empty string would
                    // throw.
                    if (!string.IsNullOrEmpty(reference))
                    {
                        if (processed.Contains(reference))
                        {
                            processed = ExcelReferenceManager.PrefixReference(processed, reference, "'" + worksheetName + "'!");
                        }
                    }
                }
            }

            output += processed;

            return output;
        }

        /// <summary>
        /// Puts the prefix before each occurrence of the reference that does not already follow a
        /// '!' or sit inside a longer reference.
        /// </summary>
        private static string PrefixReference(string formula, string reference, string prefix)
        {
            return System.Text.RegularExpressions.Regex.Replace(formula, @"(?<![\w$!:])" + System.Text.RegularExpressions.Regex.Escape(reference) + @"(?![\w$])", m => prefix + m.Value);
        }

        /// <summary>
        /// Checks if the reference is well formed and contains a reference to a range of cells anywhere in it. Excludes references within quoted text.
        /// </summary>
        public static bool ContainsReference(string userValue)
        {
            // Quoted text is removed first, so references inside string literals do not count.
            userValue = UserValuesManager.RemoveQuotedText(userValue);
            return System.Text.RegularExpressions.Regex.IsMatch(userValue, ExcelReferenceManager._containsReferenceExpression);
        }

        /// <summary>
        /// Returns a string array of all the individual references contained within the provided text.
        /// </summary>
        public static string[] GetReferences(string userValue)
        {
            List<string> output = new List<string>();

            // A value that is itself a single reference is returned whole and is not scanned.
            if (ExcelReferenceManager.IsLocalReference(userValue) || ExcelReferenceManager.IsUnqualifiedReference(userValue))
            {
                output.Add(userValue);
            }
            else
            {
                // matches a reference at the start of the string
                System.Text.RegularExpressions.Match match = System.Text.RegularExpressions.Regex.Match(userValue, @"\A" + _referenceExpression);

                while (match.Success)
                {
                    output.Add(match.Groups["range"].ToString());
                    match = match.NextMatch();
                }

                // A reference must follow at least one character that is not a word character or a
                // '$', so names such as ABC1 inside longer words are not split into references.
                match = System.Text.RegularExpressions.Regex.Match(userValue, "[^\\w$]+" + _referenceExpression);

                while (match.Success)
                {
                    output.Add(match.Groups["range"].ToString());
                    match = match.NextMatch();
                }
            }

            return output.ToArray();
        }

        /// <summary>
        /// Checks if the reference is well formed and does not contain a reference to a worksheet or workbook.
        /// e.g. A1
        /// e.g. A1:A2
        /// e.g. A:A
        /// e.g. 1:1
        /// e.g. $A$1:$A$2
        /// e.g. $A$1
        /// </summary>
        public static bool IsUnqualifiedReference(string userValue)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(userValue, ExcelReferenceManager._unqualifiedReferenceExpression);
        }

        /// <summary>
        /// Checks if the reference is well formed and contains a local reference indicator (!).
        /// e.g. !A1
        /// e.g. !A1:A2
        /// e.g. !A:A
        /// e.g. !1:1
        /// e.g. !$A$1:$A$2
        /// e.g. !$A$1
        /// </summary>
        public static bool IsLocalReference(string userValue)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(userValue, ExcelReferenceManager._localReferenceExpression);
        }

        /// <summary>
        /// Checks if the reference is well formed and contains a reference to a worksheet in the same workbook as this object.
        /// e.g. Sheet1!A1
        /// e.g. Sheet1!A1:A2
        /// e.g. Sheet1!A:A
        /// e.g. Sheet1!1:1
        /// e.g. Sheet1!$A$1:$A$2
        /// e.g. Sheet1!$A$1
        /// </summary>
        public static bool IsWorksheetQualifiedReference(string userValue)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(userValue, ExcelReferenceManager._worksheetQualifiedReferenceExpression);
        }

        /// <summary>
        /// Checks if the reference is well formed and contains a reference to a worksheet in a different workbook to this object.
        /// e.g. [File.xls]Sheet1!A1
        /// e.g. [File.xls]Sheet1!A1:A2
        /// e.g. [File.xls]Sheet1!A:A
        /// e.g. [File.xls]Sheet1!1:1
        /// e.g. [File.xls]Sheet1!$A$1:$A$2
        /// e.g. [File.xls]Sheet1!$A$1
        /// </summary>
        public static bool IsWorkbookQualifiedReference(string userValue)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(userValue, ExcelReferenceManager._workbookQualifiedReferenceExpression);
        }

        /// <summary>
        /// Converts a 1-based column number into letters. Zero or a negative number gives an empty
        /// string.
        /// </summary>
        public static string GetColumnString(int columnNumber)
        {
            string columnAddress = string.Empty;
            int remaining = columnNumber;

            while (remaining > 0)
            {
                // Decrementing before each step makes the base 26 digits run A to Z with no zero
                // digit. For example, 28 gives 27 % 26 = 1, which is B, then 27 / 26 = 1, which
                // gives 0 and A, so the result is AB.
                remaining--;
                columnAddress = Strings.ChrW(65 + remaining % 26).ToString() + columnAddress;
                remaining /= 26;
            }

            return columnAddress;
        }

        public static IList<string> GetOtherWorkbookReferences(string formula, string currentWorkBookName)
        {
            List<string> output = new List<string>();
            foreach (System.Text.RegularExpressions.Match match in System.Text.RegularExpressions.Regex.Matches(formula, ExcelReferenceManager._containsWorkbookQualifiedReferenceExpression))
            {
                // Substring test: any match that mentions the current workbook name anywhere,
                // including in the path or sheet, is treated as the current workbook.
                if (!match.Value.Contains(currentWorkBookName))
                {
                    output.Add(match.Value);
                }
            }

            return output;
        }

        public static bool ReferencesOtherWorkbook(string formula, string currentWorkBookName)
        {
            foreach (System.Text.RegularExpressions.Match rangeName in System.Text.RegularExpressions.Regex.Matches(formula, ExcelReferenceManager._workbookExpression))
            {
                // Unlike the substring test above, this compares the name exactly after stripping
                // brackets and quotes, so it is case sensitive.
                if (rangeName.Value.Trim(new[] { '\'', '[', ']' }) != currentWorkBookName)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
