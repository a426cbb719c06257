// Stand-in for the ActiveQueryBuilder component (ActiveDatabaseSoftware.ActiveQueryBuilder):
// the SQL dialects ("syntax providers"). A data provider names one by its full type name
// (DataProvider.SyntaxProviderType); the configuration library loads it from this assembly.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	public enum IdentifierCase
	{
		Insensitive = 0,
		Sensitive = 1,
		Upper = 2,
		Lower = 3
	}

	public enum KeywordFormat
	{
		UpperCase = 0,
		LowerCase = 1
	}

	public enum SkipKeywordMode
	{
		None = 0,
		Reduce = 1
	}

	public abstract class BaseSyntaxProvider
	{
		internal static readonly HashSet<string> Reserved = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			"SELECT", "FROM", "WHERE", "GROUP", "HAVING", "ORDER", "BY", "UNION", "ALL", "EXCEPT", "INTERSECT", "MINUS",
			"JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "ON", "AS", "AND", "OR", "NOT", "IN", "IS",
			"NULL", "LIKE", "ILIKE", "BETWEEN", "CASE", "WHEN", "THEN", "ELSE", "END", "DISTINCT", "TOP", "LIMIT", "OFFSET",
			"EXISTS", "ASC", "DESC", "WITH", "CAST", "USING", "FETCH", "FOR", "INTO", "TABLE", "USER", "KEY", "PERCENT"
		};

		/// <summary>How the database compares unquoted identifiers.</summary>
		public virtual IdentifierCase IdentCaseSens => IdentifierCase.Insensitive;

		public virtual string QuoteBegin => "\"";

		public virtual string QuoteEnd => "\"";

		/// <summary>Quotes a name that is not a plain identifier or is a reserved word.</summary>
		public string QuoteIdentifierIfNeeded(string name)
		{
			if (string.IsNullOrEmpty(name) || name == "*") return name;
			bool plain = (char.IsLetter(name[0]) || name[0] == '_' || name[0] == '#') && name.All(c => char.IsLetterOrDigit(c) || c == '_' || c == '$' || c == '#');
			if (plain && !Reserved.Contains(name)) return name;
			return QuoteBegin + name.Replace(QuoteEnd, QuoteEnd + QuoteEnd) + QuoteEnd;
		}
	}

	/// <summary>ANSI SQL with double-quoted identifiers.</summary>
	public class GenericSyntaxProvider : BaseSyntaxProvider
	{
	}

	/// <summary>Picks the dialect from the connection; here it reads every quoting style and writes ANSI.</summary>
	public class AutoSyntaxProvider : GenericSyntaxProvider
	{
	}

	/// <summary>SQL Server: [bracketed] identifiers.</summary>
	public class MSSQLSyntaxProvider : BaseSyntaxProvider
	{
		public override string QuoteBegin => "[";

		public override string QuoteEnd => "]";
	}

	/// <summary>PostgreSQL: double-quoted identifiers.</summary>
	public class PostgreSQLSyntaxProvider : BaseSyntaxProvider
	{
	}
}
