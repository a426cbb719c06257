// Stand-in for the ActiveQueryBuilder component: writes a query model back as SQL text
// (keyword case, line layout, quoting, alternative names and expansion of virtual objects).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	internal sealed class SqlFormat
	{
		public SqlFormat(BaseSyntaxProvider syntax)
		{
			Syntax = syntax ?? new GenericSyntaxProvider();
		}

		public BaseSyntaxProvider Syntax { get; }
		public bool LowerKeywords { get; set; }
		public bool ExpandVirtualObjects { get; set; }
		public bool UseAltNames { get; set; }
		public bool SkipOuter { get; set; }
		public bool SkipInner { get; set; }
		public bool NewLines { get; set; }
		public int Indent { get; set; }

		public static SqlFormat Plain(BaseSyntaxProvider syntax) => new SqlFormat(syntax);

		/// <summary>The same format on one line (for nested queries and expressions).</summary>
		public SqlFormat Inline() => new SqlFormat(Syntax)
		{
			LowerKeywords = LowerKeywords,
			ExpandVirtualObjects = ExpandVirtualObjects,
			UseAltNames = UseAltNames,
			SkipOuter = SkipOuter,
			SkipInner = SkipInner
		};

		public string Keyword(string keyword) => LowerKeywords ? keyword.ToLowerInvariant() : keyword.ToUpperInvariant();
	}

	internal sealed class SqlWriter
	{
		private readonly StringBuilder _sb = new StringBuilder();

		public SqlWriter(SqlFormat format)
		{
			Format = format;
		}

		public SqlFormat Format { get; }

		public void Raw(string text) => _sb.Append(text);

		public void Keyword(string keyword) => _sb.Append(Format.Keyword(keyword));

		public void KeywordOrSymbol(string text)
		{
			if (text.Any(char.IsLetter)) Keyword(text); else Raw(text);
		}

		public void Identifier(string name) => _sb.Append(Format.Syntax.QuoteIdentifierIfNeeded(name));

		/// <summary>Writes a column, following the name its source has in this format.</summary>
		public void Column(SQLObjectColumn column)
		{
			var field = column.MetadataField;
			if (!column.IsStar && field != null && Format.ExpandVirtualObjects && !string.IsNullOrWhiteSpace(field.Expression))
			{
				Raw("(" + field.Expression.Trim() + ")");
				return;
			}
			if (column.Items.Count > 1)
			{
				var source = column.Datasource?.Data as DataSource;
				if (source is DataSourceObject dso && string.IsNullOrEmpty(dso.Alias) && column.Items.Count == 2)
				{
					Raw(SqlBuilderCore.ObjectName(this, dso));
				}
				else
				{
					for (int i = column.Items.Count - 1; i >= 1; i--)
					{
						column.Items[i].Write(this);
						if (i > 1) Raw(".");
					}
				}
				Raw(".");
			}
			if (column.IsStar) { Raw("*"); return; }
			if (field != null && Format.UseAltNames && !string.IsNullOrWhiteSpace(field.AltName)) Identifier(field.AltName);
			else column.Items[0].Write(this);
		}

		public override string ToString() => _sb.ToString();
	}

	/// <summary>Writes whole queries.</summary>
	internal static class SqlBuilderCore
	{
		internal static readonly HashSet<string> Aggregates = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "SUM", "AVG", "MIN", "MAX", "COUNT" };

		public static void WriteQuery(SqlWriter w, SubQuery query, bool forceDistinct)
		{
			var parts = query.Parts;
			for (int i = 0; i < parts.Count; i++)
			{
				if (i > 0)
				{
					Break(w);
					w.Keyword(string.IsNullOrEmpty(parts[i].UnionOperator) ? "UNION" : parts[i].UnionOperator);
					Break(w);
				}
				WriteSelect(w, parts[i], forceDistinct && i == 0);
			}
			var first = query.FirstSelect();
			var sorted = first.QueryColumnList.OrderByItems.ToList();
			if (sorted.Count > 0)
			{
				Part(w, "ORDER BY");
				for (int i = 0; i < sorted.Count; i++)
				{
					if (i > 0) Separator(w);
					var row = sorted[i];
					if (parts.Count > 1) w.Raw(UnionSortKey(w, first, row));
					else w.Raw(row.FullExpressionText(w));
					if (row.SortType == ItemSortType.Desc) { w.Raw(" "); w.Keyword("DESC"); }
				}
			}
			if (!string.IsNullOrEmpty(parts[parts.Count - 1].Tail))
			{
				Break(w);
				w.Raw(parts[parts.Count - 1].Tail);
			}
		}

		/// <summary>A union is sorted by output column: its alias, its column name, or its position.</summary>
		private static string UnionSortKey(SqlWriter w, UnionSubQuery first, QueryColumnListItem row)
		{
			if (row.Select && !string.IsNullOrEmpty(row.AliasString)) return w.Format.Syntax.QuoteIdentifierIfNeeded(row.AliasString);
			if (row.Select && string.IsNullOrEmpty(row.AggregateString) && row.ExpressionColumnAST != null && !row.ExpressionColumnAST.IsStar)
			{
				return w.Format.Syntax.QuoteIdentifierIfNeeded(row.ExpressionField?.Name ?? row.ExpressionColumnAST.NonQualifiedNameNames);
			}
			var selected = first.QueryColumnList.Items.Where(r => r.Select && r.Expression != null).ToList();
			int index = selected.IndexOf(row);
			return index >= 0 ? (index + 1).ToString(System.Globalization.CultureInfo.InvariantCulture) : row.FullExpressionText(w);
		}

		private static void WriteSelect(SqlWriter w, UnionSubQuery select, bool forceDistinct)
		{
			w.Keyword("SELECT");
			if (select.Distinct || forceDistinct) { w.Raw(" "); w.Keyword("DISTINCT"); }
			if (!string.IsNullOrEmpty(select.Top)) { w.Raw(" "); w.Keyword("TOP"); w.Raw(" " + select.Top); }
			Open(w);
			WriteSelectList(w, select);
			if (select.FromClause.Count > 0)
			{
				Part(w, "FROM");
				WriteFrom(w, select.FromClause);
			}
			var where = Conditions(w, select, ConditionType.Where, select.ExtraWhere);
			if (where != null)
			{
				Part(w, "WHERE");
				w.Raw(where);
			}
			if (select.QueryColumnList.Items.Any(r => r.Grouping))
			{
				Part(w, "GROUP BY");
				WriteGroupBy(w, select);
			}
			var having = Conditions(w, select, ConditionType.Having, select.ExtraHaving);
			if (having != null)
			{
				Part(w, "HAVING");
				w.Raw(having);
			}
		}

		public static void WriteSelectList(SqlWriter w, UnionSubQuery select)
		{
			var rows = select.QueryColumnList.Items.Where(r => r.Select && r.Expression != null).ToList();
			if (rows.Count == 0) { w.Raw("*"); return; }
			for (int i = 0; i < rows.Count; i++)
			{
				if (i > 0) Separator(w);
				var row = rows[i];
				w.Raw(row.FullExpressionText(w));
				string alias = row.AliasString;
				var field = row.ExpressionField;
				if (string.IsNullOrEmpty(alias) && field != null && string.IsNullOrEmpty(row.AggregateString))
				{
					// An expanded virtual field or a renamed field keeps its column name.
					bool expanded = w.Format.ExpandVirtualObjects && !string.IsNullOrWhiteSpace(field.Expression);
					bool renamed = w.Format.UseAltNames && !string.IsNullOrWhiteSpace(field.AltName);
					if (expanded || renamed) alias = field.Name;
				}
				if (!string.IsNullOrEmpty(alias))
				{
					w.Raw(" ");
					w.Keyword("AS");
					w.Raw(" ");
					if (row.AliasToken != null && row.AliasToken.Token == alias) row.AliasToken.Write(w); else w.Identifier(alias);
				}
			}
		}

		public static void WriteGroupBy(SqlWriter w, UnionSubQuery select)
		{
			var rows = select.QueryColumnList.Items.Where(r => r.Grouping && r.Expression != null).ToList();
			for (int i = 0; i < rows.Count; i++)
			{
				if (i > 0) Separator(w);
				var inner = new SqlWriter(w.Format);
				rows[i].Expression.Write(inner);
				w.Raw(inner.ToString());
			}
		}

		/// <summary>Row criteria: entries k of all rows are ANDed into group k, groups are ORed; other conditions are ANDed to that.</summary>
		private static string Conditions(SqlWriter w, UnionSubQuery select, ConditionType type, List<AstNode> extra)
		{
			var rows = select.QueryColumnList.Items.Where(r => r.ConditionType == type && r.ConditionStrings.Count > 0 && r.Expression != null).ToList();
			int groups = rows.Count == 0 ? 0 : rows.Max(r => r.ConditionStrings.Count);
			var orGroups = new List<string>();
			for (int k = 0; k < groups; k++)
			{
				var terms = new List<string>();
				foreach (var row in rows)
				{
					string condition = row.ConditionStrings[k];
					if (string.IsNullOrWhiteSpace(condition)) continue;
					terms.Add(Criterion(w, row, condition.Trim()));
				}
				if (terms.Count > 0) orGroups.Add(string.Join(" " + w.Format.Keyword("AND") + " ", terms));
			}
			var all = new List<string>();
			if (orGroups.Count == 1) all.Add(orGroups[0]);
			else if (orGroups.Count > 1) all.Add("(" + string.Join(") " + w.Format.Keyword("OR") + " (", orGroups) + ")");
			foreach (var node in extra)
			{
				var inner = new SqlWriter(w.Format.Inline());
				node.Write(inner);
				all.Add(node.Precedence <= 2 && (orGroups.Count > 0 || extra.Count > 1) ? "(" + inner + ")" : inner.ToString());
			}
			if (all.Count == 0) return null;
			return string.Join(" " + w.Format.Keyword("AND") + " ", all);
		}

		private static readonly string[] OperatorStarts = { "=", "<", ">", "!", "LIKE ", "NOT ", "IN ", "IN(", "BETWEEN ", "IS ", "ILIKE " };

		/// <summary>One criterion: the row's expression followed by its condition ("= 5"); a bare value means equality.</summary>
		private static string Criterion(SqlWriter w, QueryColumnListItem row, string condition)
		{
			string expression = row.FullExpressionText(w);
			bool hasOperator = OperatorStarts.Any(o => condition.StartsWith(o, StringComparison.OrdinalIgnoreCase));
			string text = expression + " " + (hasOperator ? condition : "= " + condition);
			if (condition.IndexOf(" OR ", StringComparison.OrdinalIgnoreCase) >= 0) text = "(" + text + ")";
			return text;
		}

		private static void WriteFrom(SqlWriter w, DataSourceGroup group)
		{
			var written = new List<DataSource>();
			var sources = group.AllDataSources().ToList();
			for (int i = 0; i < sources.Count; i++)
			{
				var source = sources[i];
				var links = group.Links.Where(l => (l.RightDatasource == source && written.Contains(l.LeftDatasource)) || (l.LeftDatasource == source && written.Contains(l.RightDatasource))).ToList();
				if (i > 0)
				{
					if (links.Count == 0) Separator(w);
					else
					{
						JoinBreak(w);
						w.Raw(JoinKeyword(w.Format, links[0], source));
						w.Raw(" ");
					}
				}
				WriteSource(w, source);
				if (links.Count > 0)
				{
					w.Raw(" ");
					w.Keyword("ON");
					w.Raw(" ");
					for (int j = 0; j < links.Count; j++)
					{
						if (j > 0) { w.Raw(" "); w.Keyword("AND"); w.Raw(" "); }
						WriteLinkCondition(w, links[j], links.Count > 1);
					}
				}
				written.Add(source);
			}
		}

		private static string JoinKeyword(SqlFormat f, Link link, DataSource joined)
		{
			// The side already written is "left" in the text.
			bool joinedIsRight = link.RightDatasource == joined;
			var writtenSide = joinedIsRight ? link.LeftType : link.RightType;
			var joinedSide = joinedIsRight ? link.RightType : link.LeftType;
			string keyword;
			if (writtenSide == LinkSideType.Required && joinedSide == LinkSideType.Required) keyword = f.SkipOuter ? "FULL JOIN" : "FULL OUTER JOIN";
			else if (writtenSide == LinkSideType.Required) keyword = f.SkipOuter ? "LEFT JOIN" : "LEFT OUTER JOIN";
			else if (joinedSide == LinkSideType.Required) keyword = f.SkipOuter ? "RIGHT JOIN" : "RIGHT OUTER JOIN";
			else keyword = f.SkipInner ? "JOIN" : "INNER JOIN";
			return f.Keyword(keyword);
		}

		private static void WriteLinkCondition(SqlWriter w, Link link, bool bracketOr)
		{
			if (link.LinkExpression != null)
			{
				bool bracket = bracketOr && link.LinkExpression.Precedence <= 2;
				if (bracket) w.Raw("(");
				link.LinkExpression.Write(w);
				if (bracket) w.Raw(")");
				return;
			}
			w.Raw(FieldOf(w, link.LeftDatasource, link.LeftField));
			w.Raw(" = ");
			w.Raw(FieldOf(w, link.RightDatasource, link.RightField));
		}

		private static string FieldOf(SqlWriter w, DataSource source, string field)
		{
			var column = new SQLObjectColumn(source.SQLContext);
			column.Items.Add(new AstTokenIdentifier(source.SQLContext, field));
			column.Items.AddRange(source.QualifierItems(source.SQLContext));
			column.Datasource = new SQLFromSource(source.SQLContext, source);
			column.MetadataField = source.MetadataObject?.Items.Fields.FirstOrDefault(f => string.Equals(f.Name, field, StringComparison.OrdinalIgnoreCase));
			var inner = new SqlWriter(w.Format);
			inner.Column(column);
			return inner.ToString();
		}

		private static void WriteSource(SqlWriter w, DataSource source)
		{
			if (source is DataSourceQuery q)
			{
				w.Raw("(" + q.Query.Build(w.Format.Inline()) + ")");
				if (!string.IsNullOrEmpty(q.Alias)) { w.Raw(" "); WriteAlias(w, q); }
				return;
			}
			var o = (DataSourceObject)source;
			var meta = o.MetadataObject;
			if (meta != null && w.Format.ExpandVirtualObjects && !string.IsNullOrWhiteSpace(meta.Expression))
			{
				string expression = meta.Expression.Trim();
				if (!(expression.StartsWith("(") && expression.EndsWith(")"))) expression = "(" + expression + ")";
				w.Raw(expression + " ");
				w.Identifier(string.IsNullOrEmpty(o.Alias) ? meta.Name : o.Alias);
				return;
			}
			w.Raw(ObjectName(w, o));
			if (!string.IsNullOrEmpty(o.Alias)) { w.Raw(" "); WriteAlias(w, o); }
		}

		/// <summary>A source's alias, quoted as it was written when it is unchanged.</summary>
		private static void WriteAlias(SqlWriter w, DataSource source)
		{
			if (source.AliasToken != null && source.AliasToken.Token == source.Alias) source.AliasToken.Write(w);
			else w.Identifier(source.Alias);
		}

		/// <summary>A table's name in this format: its alternative name, or its name as written.</summary>
		internal static string ObjectName(SqlWriter w, DataSourceObject o)
		{
			var meta = o.MetadataObject;
			if (meta != null && w.Format.UseAltNames && !string.IsNullOrWhiteSpace(meta.AltName)) return w.Format.Syntax.QuoteIdentifierIfNeeded(meta.AltName);
			if (meta != null && w.Format.ExpandVirtualObjects && !string.IsNullOrWhiteSpace(meta.Expression)) return w.Format.Syntax.QuoteIdentifierIfNeeded(meta.Name);
			var inner = new SqlWriter(w.Format);
			o.DatabaseObject.WriteName(inner);
			return inner.ToString();
		}

		private static void Open(SqlWriter w)
		{
			if (w.Format.NewLines) w.Raw(Environment.NewLine + new string(' ', w.Format.Indent)); else w.Raw(" ");
		}

		private static void Part(SqlWriter w, string keyword)
		{
			Break(w);
			w.Keyword(keyword);
			Open(w);
		}

		private static void Break(SqlWriter w) => w.Raw(w.Format.NewLines ? Environment.NewLine : " ");

		private static void JoinBreak(SqlWriter w)
		{
			if (w.Format.NewLines) w.Raw(Environment.NewLine + new string(' ', w.Format.Indent)); else w.Raw(" ");
		}

		private static void Separator(SqlWriter w)
		{
			if (w.Format.NewLines) w.Raw("," + Environment.NewLine + new string(' ', w.Format.Indent)); else w.Raw(", ");
		}
	}
}
