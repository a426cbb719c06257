// Stand-in for the ActiveQueryBuilder component: a small SQL SELECT parser that builds the
// query model (union parts, column grid with criteria/grouping/sorting, FROM sources and join
// links) and binds column references to the metadata.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	internal enum TokenKind { Identifier, QuotedIdentifier, Number, String, Parameter, Symbol, End }

	internal sealed class Token
	{
		public TokenKind Kind;
		public string Text;
		/// <summary>The opening quote of a quoted identifier.</summary>
		public char Quote;
		public int Position;

		public bool Is(string keyword) => Kind == TokenKind.Identifier && string.Equals(Text, keyword, StringComparison.OrdinalIgnoreCase);
		public bool IsSymbol(string symbol) => Kind == TokenKind.Symbol && Text == symbol;
		public override string ToString() => Text;
	}

	internal static class SqlTokenizer
	{
		public static List<Token> Tokenize(string sql)
		{
			var tokens = new List<Token>();
			int i = 0;
			int n = sql.Length;
			while (i < n)
			{
				char c = sql[i];
				if (char.IsWhiteSpace(c)) { i++; continue; }
				if (c == '-' && i + 1 < n && sql[i + 1] == '-')
				{
					while (i < n && sql[i] != '\n') i++;
					continue;
				}
				if (c == '/' && i + 1 < n && sql[i + 1] == '*')
				{
					int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
					i = end < 0 ? n : end + 2;
					continue;
				}
				int start = i;
				if (c == '\'' || ((c == 'N' || c == 'n' || c == 'E' || c == 'e') && i + 1 < n && sql[i + 1] == '\''))
				{
					if (c != '\'') i++;
					i++;
					while (true)
					{
						if (i >= n) throw new SQLParsingException("Unterminated string", start);
						if (sql[i] == '\'')
						{
							if (i + 1 < n && sql[i + 1] == '\'') { i += 2; continue; }
							i++;
							break;
						}
						i++;
					}
					tokens.Add(new Token { Kind = TokenKind.String, Text = sql.Substring(start, i - start), Position = start });
					continue;
				}
				if (c == '"' || c == '[' || c == '`')
				{
					char close = c == '[' ? ']' : c;
					var name = new StringBuilder();
					i++;
					while (true)
					{
						if (i >= n) throw new SQLParsingException("Unterminated identifier", start);
						if (sql[i] == close)
						{
							if (i + 1 < n && sql[i + 1] == close) { name.Append(close); i += 2; continue; }
							i++;
							break;
						}
						name.Append(sql[i]);
						i++;
					}
					tokens.Add(new Token { Kind = TokenKind.QuotedIdentifier, Text = name.ToString(), Quote = c, Position = start });
					continue;
				}
				if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
				{
					while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
					if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || sql[i + 1] == '-' || sql[i + 1] == '+'))
					{
						i += 2;
						while (i < n && char.IsDigit(sql[i])) i++;
					}
					tokens.Add(new Token { Kind = TokenKind.Number, Text = sql.Substring(start, i - start), Position = start });
					continue;
				}
				if (char.IsLetter(c) || c == '_' || c == '#')
				{
					while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#')) i++;
					tokens.Add(new Token { Kind = TokenKind.Identifier, Text = sql.Substring(start, i - start), Position = start });
					continue;
				}
				if ((c == '@' || c == ':' || c == '$') && i + 1 < n && (char.IsLetterOrDigit(sql[i + 1]) || sql[i + 1] == '_' || sql[i + 1] == '@'))
				{
					i++;
					while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@')) i++;
					tokens.Add(new Token { Kind = TokenKind.Parameter, Text = sql.Substring(start, i - start), Position = start });
					continue;
				}
				if (c == '?')
				{
					i++;
					tokens.Add(new Token { Kind = TokenKind.Parameter, Text = "?", Position = start });
					continue;
				}
				if (c == '{')
				{
					int depth = 0;
					while (i < n)
					{
						if (sql[i] == '{') depth++;
						else if (sql[i] == '}' && --depth == 0) { i++; break; }
						i++;
					}
					if (depth != 0) throw new SQLParsingException("Unterminated {", start);
					tokens.Add(new Token { Kind = TokenKind.Parameter, Text = sql.Substring(start, i - start), Position = start });
					continue;
				}
				string two = i + 1 < n ? sql.Substring(i, 2) : null;
				if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||" || two == "::")
				{
					tokens.Add(new Token { Kind = TokenKind.Symbol, Text = two, Position = start });
					i += 2;
					continue;
				}
				if ("(),.*+-/%=<>;".IndexOf(c) >= 0)
				{
					tokens.Add(new Token { Kind = TokenKind.Symbol, Text = c.ToString(), Position = start });
					i++;
					continue;
				}
				throw new SQLParsingException("Unexpected character '" + c + "'", start);
			}
			tokens.Add(new Token { Kind = TokenKind.End, Text = string.Empty, Position = n });
			return tokens;
		}
	}

	internal sealed class SqlParser
	{
		private readonly List<Token> _tokens;
		private int _pos;
		private readonly BaseSQLContext _ctx;
		private readonly QueryBuilder _qb;

		private SqlParser(string sql, BaseSQLContext ctx, QueryBuilder qb)
		{
			_tokens = SqlTokenizer.Tokenize(sql);
			_ctx = ctx;
			_qb = qb;
		}

		// ----- entry points -----

		public static SubQuery EmptyQuery(QueryBuilder qb)
		{
			var query = new SubQuery(qb, null);
			query.Parts.Add(new UnionSubQuery(qb, query));
			return query;
		}

		/// <summary>Parses a SELECT statement (optionally bracketed, optionally ended by ;) into a model.</summary>
		public static SubQuery ParseQuery(string sql, QueryBuilder qb, UnionSubQuery outer)
		{
			var p = new SqlParser(sql, qb.SQLContext, qb);
			var query = p.Query(outer);
			while (p.Peek.IsSymbol(";")) p._pos++;
			if (p.Peek.Kind != TokenKind.End) throw p.Error("Unexpected '" + p.Peek.Text + "'");
			return query;
		}

		/// <summary>Parses one expression, bound to the sources of <paramref name="scope"/> when given.</summary>
		public static AstNode ParseExpression(string text, BaseSQLContext ctx, UnionSubQuery scope)
		{
			var p = new SqlParser(text, ctx, scope?.QueryBuilder);
			var node = p.Expression(scope);
			if (p.Peek.Kind != TokenKind.End) throw p.Error("Unexpected '" + p.Peek.Text + "'");
			return node;
		}

		/// <summary>Parses the definition of a virtual object or field: a query or an expression.</summary>
		public static AstNode ParseExpressionOrQuery(string text, BaseSQLContext ctx)
		{
			string trimmed = text.Trim();
			string inner = trimmed;
			while (inner.StartsWith("(") && inner.EndsWith(")")) inner = inner.Substring(1, inner.Length - 2).Trim();
			if (inner.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase))
			{
				var qb = new QueryBuilder { SyntaxProvider = ctx.SyntaxProvider };
				return new SQLExpressionSubQuery(ctx, ParseQuery(trimmed, qb, null));
			}
			return ParseExpression(trimmed, ctx, null);
		}

		/// <summary>Splits a dotted, possibly quoted, name into its parts (outermost first).</summary>
		public static List<string> SplitQualifiedName(string name)
		{
			var parts = new List<string>();
			try
			{
				var tokens = SqlTokenizer.Tokenize(name);
				bool expectName = true;
				foreach (var t in tokens)
				{
					if (t.Kind == TokenKind.End) break;
					if (expectName && (t.Kind == TokenKind.Identifier || t.Kind == TokenKind.QuotedIdentifier)) { parts.Add(t.Text); expectName = false; }
					else if (!expectName && t.IsSymbol(".")) expectName = true;
					else return new List<string> { name };
				}
			}
			catch (SQLParsingException)
			{
				return new List<string> { name };
			}
			return parts.Count == 0 ? new List<string> { name } : parts;
		}

		/// <summary>Finds a table of the container by (possibly qualified) name, or by alternative name.</summary>
		public static MetadataObject FindObject(MetadataContainer container, string name, bool allowAltName)
		{
			return FindObject(container, SplitQualifiedName(name), allowAltName);
		}

		internal static MetadataObject FindObject(MetadataContainer container, IList<string> parts, bool allowAltName)
		{
			if (container == null || parts.Count == 0) return null;
			bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
			string name = parts[parts.Count - 1];
			string schema = parts.Count >= 2 ? parts[parts.Count - 2] : null;
			string database = parts.Count >= 3 ? parts[parts.Count - 3] : null;
			var objects = container.GetAllObjects().ToList();
			var match = objects.FirstOrDefault(o => Same(o.Name, name) && (schema == null || Same(o.Schema?.Name, schema)) && (database == null || Same(o.Database?.Name, database)))
				?? objects.FirstOrDefault(o => Same(o.NameFull, string.Join(".", parts)));
			if (match == null && allowAltName && parts.Count == 1) match = objects.FirstOrDefault(o => Same(o.AltName, name));
			return match;
		}

		internal static int BinaryPrecedence(string op)
		{
			switch (op.ToUpperInvariant())
			{
				case "OR": return 1;
				case "AND": return 2;
				case "=": case "<>": case "!=": case "<": case ">": case "<=": case ">=": return 4;
				case "+": case "-": case "||": return 5;
				case "*": case "/": case "%": return 6;
				default: return 5;
			}
		}

		// ----- token helpers -----

		private Token Peek => _tokens[_pos];
		private Token PeekAt(int offset) => _tokens[Math.Min(_pos + offset, _tokens.Count - 1)];
		private Token Next() => _tokens[_pos++];

		private SQLParsingException Error(string message) => new SQLParsingException(message, Peek.Position);

		private bool Accept(string keyword)
		{
			if (Peek.Is(keyword)) { _pos++; return true; }
			return false;
		}

		private bool AcceptSymbol(string symbol)
		{
			if (Peek.IsSymbol(symbol)) { _pos++; return true; }
			return false;
		}

		private void Expect(string keyword)
		{
			if (!Accept(keyword)) throw Error("Expected " + keyword);
		}

		private void ExpectSymbol(string symbol)
		{
			if (!AcceptSymbol(symbol)) throw Error("Expected '" + symbol + "'");
		}

		private bool IsName(Token t) => t.Kind == TokenKind.QuotedIdentifier || (t.Kind == TokenKind.Identifier && !BaseSyntaxProvider.Reserved.Contains(t.Text));

		private bool StartsQuery(int offset)
		{
			int i = _pos + offset;
			while (i < _tokens.Count && _tokens[i].IsSymbol("(")) i++;
			return i < _tokens.Count && _tokens[i].Is("SELECT");
		}

		// ----- queries -----

		private SubQuery Query(UnionSubQuery outer)
		{
			var query = new SubQuery(_qb, outer);
			string op = string.Empty;
			while (true)
			{
				if (Peek.IsSymbol("(") && StartsQuery(0))
				{
					// A bracketed query: its parts join this one.
					_pos++;
					var inner = Query(outer);
					ExpectSymbol(")");
					foreach (var part in inner.Parts)
					{
						var moved = part;
						if (query.Parts.Count > 0 && string.IsNullOrEmpty(moved.UnionOperator)) moved.UnionOperator = op;
						query.Parts.Add(Rehome(moved, query));
					}
				}
				else
				{
					var select = Select(query, outer);
					select.UnionOperator = query.Parts.Count == 0 ? string.Empty : op;
					query.Parts.Add(select);
				}
				if (Accept("UNION")) op = Accept("ALL") ? "UNION ALL" : (Accept("DISTINCT") ? "UNION" : "UNION");
				else if (Accept("EXCEPT")) op = "EXCEPT";
				else if (Accept("MINUS")) op = "MINUS";
				else if (Accept("INTERSECT")) op = "INTERSECT";
				else break;
			}
			if (Peek.Is("ORDER")) OrderBy(query.Parts[0], query.Parts.Count > 1);
			Tail(query.Parts[query.Parts.Count - 1]);
			return query;
		}

		/// <summary>Moves a union part parsed inside brackets into the enclosing query.</summary>
		private static UnionSubQuery Rehome(UnionSubQuery part, SubQuery owner)
		{
			part.Owner = owner;
			return part;
		}

		private void Tail(UnionSubQuery last)
		{
			// LIMIT / OFFSET / FETCH are kept as written.
			if (!(Peek.Is("LIMIT") || Peek.Is("OFFSET") || Peek.Is("FETCH"))) return;
			int start = Peek.Position;
			int depth = 0;
			var sb = new StringBuilder();
			while (Peek.Kind != TokenKind.End && !(depth == 0 && (Peek.IsSymbol(")") || Peek.IsSymbol(";"))))
			{
				if (Peek.IsSymbol("(")) depth++;
				if (Peek.IsSymbol(")")) depth--;
				if (sb.Length > 0) sb.Append(' ');
				sb.Append(TokenText(Next()));
			}
			last.Tail = sb.ToString();
		}

		private string TokenText(Token t)
		{
			if (t.Kind == TokenKind.QuotedIdentifier) return _ctx.SyntaxProvider.QuoteIdentifierIfNeeded(t.Text);
			return t.Text;
		}

		private UnionSubQuery Select(SubQuery owner, UnionSubQuery outer)
		{
			Expect("SELECT");
			var select = new UnionSubQuery(_qb, owner);
			if (Accept("DISTINCT")) select.Distinct = true;
			else Accept("ALL");
			if (Accept("TOP"))
			{
				var top = new StringBuilder();
				if (AcceptSymbol("("))
				{
					top.Append("(" + TokenText(Next()) + ")");
					ExpectSymbol(")");
				}
				else top.Append(TokenText(Next()));
				if (Accept("PERCENT")) top.Append(" PERCENT");
				if (Accept("WITH")) { Expect("TIES"); top.Append(" WITH TIES"); }
				select.Top = top.ToString();
			}

			// The select list is read first and bound after FROM is known.
			var items = new List<Tuple<AstNode, AstTokenIdentifier>>();
			do
			{
				var expression = Expression(select);
				AstTokenIdentifier alias = null;
				if (Accept("AS")) alias = Identifier(NameToken());
				else if (IsName(Peek)) alias = Identifier(NameToken());
				else if (Peek.Kind == TokenKind.String) alias = new AstTokenIdentifier(_ctx, Unquote(Next().Text));
				items.Add(Tuple.Create(expression, alias));
			}
			while (AcceptSymbol(","));

			if (Accept("FROM")) From(select);

			foreach (var item in items)
			{
				var row = NewRow(select, item.Item1, true);
				row.Select = true;
				if (item.Item2 != null && !string.IsNullOrEmpty(item.Item2.Token))
				{
					row.AliasString = item.Item2.Token;
					row.AliasToken = item.Item2;
				}
			}

			if (Accept("WHERE")) Criteria(select, Expression(select), ConditionType.Where);

			if (Accept("GROUP"))
			{
				Expect("BY");
				do
				{
					var expression = Expression(select);
					select.Bind(expression);
					var row = FindRow(select, expression, null) ?? NewRow(select, expression, false);
					row.Grouping = true;
				}
				while (AcceptSymbol(","));
			}

			if (Accept("HAVING")) Criteria(select, Expression(select), ConditionType.Having);
			return select;
		}

		private void OrderBy(UnionSubQuery select, bool union)
		{
			Expect("ORDER");
			Expect("BY");
			int order = select.QueryColumnList.Items.Where(r => r.SortType != ItemSortType.NotSorted).Select(r => r.SortOrder).DefaultIfEmpty(0).Max();
			do
			{
				QueryColumnListItem row = null;
				var expression = Expression(select);
				select.Bind(expression);
				var selected = select.QueryColumnList.Items.Where(r => r.Select).ToList();
				if (expression is SQLExpressionConstant c && c.Items.Count == 1 && int.TryParse(c.Items[0].ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int index) && index >= 1 && index <= selected.Count)
				{
					row = selected[index - 1];
				}
				else if (expression is SQLExpressionColumn col && col.Column.Items.Count == 1)
				{
					row = selected.FirstOrDefault(r => string.Equals(r.AliasString, col.Column.NonQualifiedNameNames, StringComparison.OrdinalIgnoreCase));
				}
				if (row == null) row = FindRow(select, expression, r => r.SortType == ItemSortType.NotSorted);
				if (row == null)
				{
					if (union) throw Error("ORDER BY of a union must name an output column");
					row = NewRow(select, expression, false);
				}
				var sort = ItemSortType.Asc;
				if (Accept("DESC")) sort = ItemSortType.Desc;
				else Accept("ASC");
				if (Accept("NULLS")) { if (!Accept("FIRST")) Expect("LAST"); }
				row.SortType = sort;
				row.SortOrder = ++order;
			}
			while (AcceptSymbol(","));
		}

		/// <summary>Splits a WHERE/HAVING condition into per-row criteria; what does not fit one row is kept whole.</summary>
		private void Criteria(UnionSubQuery select, AstNode condition, ConditionType type)
		{
			select.Bind(condition);
			var conjuncts = condition is SQLExpressionAnd and && !(condition is SQLExpressionOr) ? and.Items.ToList() : new List<AstNode> { condition };
			foreach (var term in conjuncts)
			{
				var left = (term as SQLExpressionExpressionItem)?.LExpression;
				bool simple = left != null && !(term is SQLExpressionOperatorUnary) && !(term is SQLExpressionTypeCast)
					&& (!(term is SQLExpressionOperatorBinary b) || BinaryPrecedence(b.OperatorObj.OperatorName) == 4)
					&& !(left is SQLExpressionConstant) && !(left is SQLExpressionParameter)
					&& (type == ConditionType.Having) == ContainsAggregate(left);
				if (!simple)
				{
					(type == ConditionType.Where ? select.ExtraWhere : select.ExtraHaving).Add(term);
					continue;
				}
				string full = term.ToString();
				string leftText = left.ToString();
				string rest = full.StartsWith(leftText, StringComparison.Ordinal) ? full.Substring(leftText.Length).Trim() : null;
				if (rest == null)
				{
					(type == ConditionType.Where ? select.ExtraWhere : select.ExtraHaving).Add(term);
					continue;
				}
				var row = FindRow(select, left, r => r.ConditionStrings.Count == 0 && (r.ConditionType == ConditionType.NoCondition || r.ConditionType == type))
					?? NewRow(select, left, false);
				row.ConditionType = type;
				row.ConditionStrings[0] = rest;
			}
		}

		private static bool ContainsAggregate(AstNode node)
		{
			switch (node)
			{
				case null: return false;
				case SQLExpressionAggregate _: return true;
				case SQLExpressionOperatorBinary b: return ContainsAggregate(b.LExpression) || ContainsAggregate(b.RExpression);
				case SQLExpressionExpressionItem e: return ContainsAggregate(e.LExpression);
				case SQLExpressionFunction f: return f.Params != null && f.Params.Any(ContainsAggregate);
				case SQLExpressionCase c: return c.Items.OfType<SQLCaseFunctionItem>().Any(i => ContainsAggregate(i.Test) || ContainsAggregate(i.Result)) || ContainsAggregate(c.ElseExpression);
				case AstNodeWithList l: return l.Items.Any(ContainsAggregate);
				default: return false;
			}
		}

		/// <summary>A new grid row for an expression; a one-argument aggregate becomes the row's aggregate.</summary>
		private static QueryColumnListItem NewRow(UnionSubQuery select, AstNode expression, bool splitAggregate)
		{
			var row = new QueryColumnListItem(select.QueryColumnList);
			if (expression is SQLExpressionAggregate agg && !agg.Distinct && agg.Params.Count == 1)
			{
				row.AggregateString = agg.Name.Token;
				expression = agg.Params[0];
			}
			row.SetExpression(expression);
			select.QueryColumnList.Items.Add(row);
			return row;
		}

		/// <summary>The first row whose expression (with its aggregate) is the same SQL.</summary>
		private static QueryColumnListItem FindRow(UnionSubQuery select, AstNode expression, Func<QueryColumnListItem, bool> filter)
		{
			string text = expression.ToString();
			foreach (var row in select.QueryColumnList.Items)
			{
				if (filter != null && !filter(row)) continue;
				string rowText = string.IsNullOrEmpty(row.AggregateString) ? row.ExpressionString : row.AggregateString + "(" + row.ExpressionString + ")";
				if (string.Equals(rowText, text, StringComparison.OrdinalIgnoreCase)) return row;
			}
			return null;
		}

		// ----- FROM -----

		private void From(UnionSubQuery select)
		{
			var group = select.FromClause;
			TableReference(select, group);
			while (true)
			{
				if (AcceptSymbol(",")) { TableReference(select, group); continue; }
				var leftType = LinkSideType.Inner;
				var rightType = LinkSideType.Inner;
				bool cross = false;
				if (Accept("INNER")) { }
				else if (Accept("LEFT")) { Accept("OUTER"); leftType = LinkSideType.Required; }
				else if (Accept("RIGHT")) { Accept("OUTER"); rightType = LinkSideType.Required; }
				else if (Accept("FULL")) { Accept("OUTER"); leftType = rightType = LinkSideType.Required; }
				else if (Accept("CROSS")) cross = true;
				else if (!Peek.Is("JOIN")) break;
				Expect("JOIN");
				var before = group.AllDataSources().ToList();
				var joined = TableReference(select, group);
				if (cross) continue;
				Expect("ON");
				var condition = Expression(select);
				select.Bind(condition);
				AddLinks(group, before, joined, condition, leftType, rightType);
			}
		}

		/// <summary>One link per column = column term between the new source and an earlier one; the rest in one link.</summary>
		private void AddLinks(DataSourceGroup group, List<DataSource> before, DataSource joined, AstNode condition, LinkSideType leftType, LinkSideType rightType)
		{
			var terms = condition is SQLExpressionAnd and && !(condition is SQLExpressionOr) ? and.Items.ToList() : new List<AstNode> { condition };
			var rest = new List<AstNode>();
			DataSource partner = null;
			foreach (var term in terms)
			{
				if (term is SQLExpressionOperatorBinary b && b.OperatorObj.OperatorName == "="
					&& b.LExpression is SQLExpressionColumn l && b.RExpression is SQLExpressionColumn r)
				{
					var ls = l.Column.Datasource?.Data as DataSource;
					var rs = r.Column.Datasource?.Data as DataSource;
					if (ls != null && rs != null && ls != rs && (ls == joined || rs == joined) && before.Contains(ls == joined ? rs : ls))
					{
						var left = ls == joined ? r : l;
						var right = ls == joined ? l : r;
						var leftSource = (DataSource)left.Column.Datasource.Data;
						var link = new Link(_qb)
						{
							LeftDatasource = leftSource,
							LeftField = left.Column.MetadataField?.Name ?? left.Column.NonQualifiedNameNames,
							RightDatasource = joined,
							RightField = right.Column.MetadataField?.Name ?? right.Column.NonQualifiedNameNames,
							LeftType = leftType,
							RightType = rightType,
							LinkExpression = term
						};
						link.SetCardinalities();
						group.Links.Add(link);
						partner = partner ?? leftSource;
						continue;
					}
				}
				rest.Add(term);
			}
			if (rest.Count == 0) return;
			if (partner == null)
			{
				partner = FirstSourceIn(rest, before) ?? before.LastOrDefault();
				if (partner == null) throw Error("JOIN without a table to join to");
			}
			AstNode expression = rest.Count == 1 ? rest[0] : MakeAnd(rest);
			group.Links.Add(new Link(_qb) { LeftDatasource = partner, RightDatasource = joined, LeftType = leftType, RightType = rightType, LinkExpression = expression });
		}

		private AstNode MakeAnd(List<AstNode> terms)
		{
			var and = new SQLExpressionAnd(_ctx);
			and.Items.AddRange(terms);
			return and;
		}

		private static DataSource FirstSourceIn(IEnumerable<AstNode> nodes, List<DataSource> candidates)
		{
			foreach (var column in nodes.SelectMany(SqlBinder.Columns))
			{
				if (column.Datasource?.Data is DataSource ds && candidates.Contains(ds)) return ds;
			}
			return null;
		}

		private DataSource TableReference(UnionSubQuery select, DataSourceGroup group)
		{
			DataSource source;
			if (Peek.IsSymbol("(") && StartsQuery(0))
			{
				_pos++;
				var query = Query(select);
				ExpectSymbol(")");
				source = new DataSourceQuery(_qb, group, query);
			}
			else
			{
				var tokens = new List<Token> { NameToken() };
				while (AcceptSymbol(".")) tokens.Add(NameToken());
				var parts = tokens.Select(t => t.Text).ToList();
				var name = new SQLDatabaseObject(_ctx);
				for (int i = tokens.Count - 1; i >= 0; i--) name.Items.Add(Identifier(tokens[i]));
				var dso = new DataSourceObject(_qb, group, name);
				dso.MetadataObject = FindObject(_qb?.MetadataContainer, parts, true);
				if (dso.MetadataObject != null && parts.Count == 1 && !string.Equals(dso.MetadataObject.Name, parts[0], StringComparison.OrdinalIgnoreCase))
				{
					// Written by its alternative name: the model keeps the real name.
					name.Items.Clear();
					name.Items.Add(new AstTokenIdentifier(_ctx, dso.MetadataObject.Name));
				}
				source = dso;
			}
			if (Accept("AS") || (IsName(Peek) && !Peek.Is("WITH")))
			{
				var alias = Identifier(NameToken());
				source.Alias = alias.Token;
				source.AliasToken = alias;
			}
			if (Peek.Is("WITH") && PeekAt(1).IsSymbol("("))
			{
				// Table hints are dropped.
				_pos++;
				int depth = 0;
				do
				{
					if (Peek.IsSymbol("(")) depth++;
					if (Peek.IsSymbol(")")) depth--;
					Next();
				}
				while (depth > 0 && Peek.Kind != TokenKind.End);
			}
			if (source is DataSourceQuery && string.IsNullOrEmpty(source.Alias)) source.Alias = "q" + (group.Count + 1);
			group.Items.Add(source);
			return source;
		}

		private string Name() => NameToken().Text;

		private Token NameToken()
		{
			var t = Peek;
			if (t.Kind == TokenKind.QuotedIdentifier || t.Kind == TokenKind.Identifier)
			{
				_pos++;
				return t;
			}
			throw Error("Expected a name");
		}

		/// <summary>An identifier node that keeps the quotes it was written with.</summary>
		private AstTokenIdentifier Identifier(Token t)
		{
			var id = new AstTokenIdentifier(_ctx, t.Text);
			if (t.Kind == TokenKind.QuotedIdentifier) id.SetQuotes(t.Quote.ToString(), t.Quote == '[' ? "]" : t.Quote.ToString());
			return id;
		}

		private static string Unquote(string literal) => literal.Substring(1, literal.Length - 2).Replace("''", "'");

		// ----- expressions -----

		private AstNode Expression(UnionSubQuery scope) => Or(scope);

		private AstNode Or(UnionSubQuery scope)
		{
			var first = And(scope);
			if (!Peek.Is("OR")) return first;
			var or = new SQLExpressionOr(_ctx);
			or.Items.Add(first);
			while (Accept("OR")) or.Items.Add(And(scope));
			return or;
		}

		private AstNode And(UnionSubQuery scope)
		{
			var first = Not(scope);
			if (!Peek.Is("AND")) return first;
			var and = new SQLExpressionAnd(_ctx);
			and.Items.Add(first);
			while (Accept("AND")) and.Items.Add(Not(scope));
			return and;
		}

		private AstNode Not(UnionSubQuery scope)
		{
			if (Peek.Is("NOT") && !PeekAt(1).Is("EXISTS"))
			{
				_pos++;
				return new SQLExpressionOperatorUnary(_ctx, "NOT") { LExpression = Not(scope) };
			}
			return Predicate(scope);
		}

		private AstNode Predicate(UnionSubQuery scope)
		{
			var left = Additive(scope);
			var t = Peek;
			if (t.Kind == TokenKind.Symbol && (t.Text == "=" || t.Text == "<>" || t.Text == "!=" || t.Text == "<" || t.Text == ">" || t.Text == "<=" || t.Text == ">="))
			{
				_pos++;
				return new SQLExpressionOperatorBinary(_ctx, t.Text) { LExpression = left, RExpression = Additive(scope) };
			}
			bool not = false;
			if (Peek.Is("NOT") && (PeekAt(1).Is("LIKE") || PeekAt(1).Is("ILIKE") || PeekAt(1).Is("IN") || PeekAt(1).Is("BETWEEN")))
			{
				_pos++;
				not = true;
			}
			if (Peek.Is("LIKE") || Peek.Is("ILIKE"))
			{
				string op = Next().Text.ToUpperInvariant();
				var like = new SQLExpressionLikeTemplate(_ctx) { LExpression = left, LikeOperator = not ? "NOT " + op : op, Like = Additive(scope) };
				if (Accept("ESCAPE")) like.Escape = Primary(scope);
				return like;
			}
			if (Accept("IN"))
			{
				var inSet = new SQLExpressionInSet(_ctx) { LExpression = left, Not = not };
				ExpectSymbol("(");
				if (Peek.Is("SELECT"))
				{
					inSet.SetItems.Add(new SQLExpressionSubQuery(_ctx, Query(scope)));
				}
				else
				{
					do inSet.SetItems.Add(Expression(scope)); while (AcceptSymbol(","));
				}
				ExpectSymbol(")");
				return inSet;
			}
			if (Accept("BETWEEN"))
			{
				var between = new SQLExpressionBetween(_ctx) { LExpression = left, Not = not };
				between.Min = Additive(scope);
				Expect("AND");
				between.Max = Additive(scope);
				return between;
			}
			if (not) throw Error("Expected LIKE, IN or BETWEEN");
			if (Accept("IS"))
			{
				bool isNot = Accept("NOT");
				Expect("NULL");
				return new SQLExpressionIsNull(_ctx) { LExpression = left, Not = isNot };
			}
			return left;
		}

		private AstNode Additive(UnionSubQuery scope)
		{
			var left = Multiplicative(scope);
			while (Peek.IsSymbol("+") || Peek.IsSymbol("-") || Peek.IsSymbol("||"))
			{
				string op = Next().Text;
				left = new SQLExpressionOperatorBinary(_ctx, op) { LExpression = left, RExpression = Multiplicative(scope) };
			}
			return left;
		}

		private AstNode Multiplicative(UnionSubQuery scope)
		{
			var left = Unary(scope);
			while (Peek.IsSymbol("*") || Peek.IsSymbol("/") || Peek.IsSymbol("%"))
			{
				string op = Next().Text;
				left = new SQLExpressionOperatorBinary(_ctx, op) { LExpression = left, RExpression = Unary(scope) };
			}
			return left;
		}

		private AstNode Unary(UnionSubQuery scope)
		{
			if (Peek.IsSymbol("-") || Peek.IsSymbol("+"))
			{
				string op = Next().Text;
				if (op == "-" && Peek.Kind == TokenKind.Number) return new SQLExpressionConstant(_ctx, "-" + Next().Text);
				return new SQLExpressionOperatorUnary(_ctx, op) { LExpression = Unary(scope) };
			}
			var node = Primary(scope);
			while (AcceptSymbol("::"))
			{
				node = new SQLExpressionTypeCast(_ctx) { LExpression = node, CastToType = new AstToken(_ctx, TypeName()) };
			}
			return node;
		}

		private string TypeName()
		{
			var sb = new StringBuilder(Name());
			while (IsName(Peek) && !Peek.Is("AS")) sb.Append(' ').Append(Name());
			if (AcceptSymbol("("))
			{
				sb.Append('(');
				bool first = true;
				while (!Peek.IsSymbol(")"))
				{
					if (Peek.Kind == TokenKind.End) throw Error("Expected ')'");
					var t = Next();
					if (!first && !t.IsSymbol(",")) sb.Append(' ');
					sb.Append(t.Text);
					first = t.IsSymbol(",");
					if (t.IsSymbol(",")) first = true;
				}
				ExpectSymbol(")");
				sb.Append(')');
			}
			return sb.ToString();
		}

		private AstNode Primary(UnionSubQuery scope)
		{
			var t = Peek;
			switch (t.Kind)
			{
				case TokenKind.Number:
				case TokenKind.String:
					_pos++;
					return new SQLExpressionConstant(_ctx, t.Text);
				case TokenKind.Parameter:
					_pos++;
					return new SQLExpressionParameter(_ctx, t.Text);
				case TokenKind.Symbol:
					if (t.Text == "*")
					{
						_pos++;
						return Column(new List<Token> { t });
					}
					if (t.Text == "(")
					{
						_pos++;
						if (Peek.Is("SELECT"))
						{
							var sub = new SQLExpressionSubQuery(_ctx, Query(scope));
							ExpectSymbol(")");
							return sub;
						}
						var inner = Expression(scope);
						ExpectSymbol(")");
						return inner;
					}
					break;
				case TokenKind.Identifier:
					if (t.Is("NULL") || t.Is("TRUE") || t.Is("FALSE"))
					{
						_pos++;
						return new SQLExpressionConstant(_ctx, t.Text.ToUpperInvariant());
					}
					if (t.Is("CASE")) return Case(scope);
					if (t.Is("CAST") && PeekAt(1).IsSymbol("("))
					{
						_pos += 2;
						var cast = new SQLExpressionTypeCast(_ctx) { LExpression = Expression(scope) };
						Expect("AS");
						cast.CastToType = new AstToken(_ctx, TypeName());
						ExpectSymbol(")");
						return cast;
					}
					if (t.Is("EXISTS"))
					{
						_pos++;
						ExpectSymbol("(");
						var sub = new SQLExpressionSubQuery(_ctx, Query(scope)) { Exists = true };
						ExpectSymbol(")");
						return sub;
					}
					if (t.Is("NOT") && PeekAt(1).Is("EXISTS"))
					{
						_pos++;
						return new SQLExpressionOperatorUnary(_ctx, "NOT") { LExpression = Primary(scope) };
					}
					if (BaseSyntaxProvider.Reserved.Contains(t.Text) && !PeekAt(1).IsSymbol("(")) break;
					return NameOrCall(scope);
				case TokenKind.QuotedIdentifier:
					return NameOrCall(scope);
			}
			throw Error(t.Kind == TokenKind.End ? "Unexpected end of text" : "Unexpected '" + t.Text + "'");
		}

		private AstNode NameOrCall(UnionSubQuery scope)
		{
			var tokens = new List<Token> { NameToken() };
			while (AcceptSymbol("."))
			{
				if (Peek.IsSymbol("*")) { tokens.Add(Next()); return Column(tokens); }
				tokens.Add(NameToken());
			}
			if (!AcceptSymbol("(")) return Column(tokens);
			var parts = tokens.Select(t => t.Text).ToList();

			string name = parts[parts.Count - 1];
			if (parts.Count == 1 && SqlBuilderCore.Aggregates.Contains(name))
			{
				var agg = new SQLExpressionAggregate(_ctx) { Name = new AstToken(_ctx, name.ToUpperInvariant()) };
				if (Accept("DISTINCT")) agg.Distinct = true;
				else Accept("ALL");
				if (Peek.IsSymbol("*")) agg.Params.Add(Column(new List<Token> { Next() }));
				else do agg.Params.Add(Expression(scope)); while (AcceptSymbol(","));
				ExpectSymbol(")");
				if (Peek.Is("OVER")) throw Error("Window functions are not supported");
				return agg;
			}
			var function = new SQLExpressionFunction(_ctx)
			{
				Name = SQLQualifiedName.FromParts<SQLQualifiedName>(_ctx, parts),
				Params = new List<AstNode>()
			};
			if (!Peek.IsSymbol(")"))
			{
				do function.Params.Add(Expression(scope)); while (AcceptSymbol(","));
			}
			ExpectSymbol(")");
			if (Peek.Is("OVER")) throw Error("Window functions are not supported");
			return function;
		}

		private AstNode Column(List<Token> parts)
		{
			var column = new SQLObjectColumn(_ctx);
			for (int i = parts.Count - 1; i >= 0; i--) column.Items.Add(parts[i].IsSymbol("*") ? (AstNode)new AstToken(_ctx, "*") : Identifier(parts[i]));
			return new SQLExpressionColumn(_ctx) { Column = column };
		}

		private AstNode Case(UnionSubQuery scope)
		{
			Expect("CASE");
			var node = new SQLExpressionCase(_ctx);
			if (!Peek.Is("WHEN")) node.CaseExpression = Expression(scope);
			while (Accept("WHEN"))
			{
				var item = new SQLCaseFunctionItem(_ctx) { Test = Expression(scope) };
				Expect("THEN");
				item.Result = Expression(scope);
				node.Items.Add(item);
			}
			if (node.Items.Count == 0) throw Error("Expected WHEN");
			if (Accept("ELSE")) node.ElseExpression = Expression(scope);
			Expect("END");
			return node;
		}
	}

	/// <summary>Binds column references to FROM sources and metadata fields.</summary>
	internal static class SqlBinder
	{
		public static IEnumerable<SQLObjectColumn> Columns(AstNode node)
		{
			switch (node)
			{
				case null: yield break;
				case SQLExpressionColumn c: if (c.Column != null) yield return c.Column; yield break;
				case SQLExpressionSubQuery _: yield break;
				case SQLExpressionOperatorBinary b:
					foreach (var x in Columns(b.LExpression)) yield return x;
					foreach (var x in Columns(b.RExpression)) yield return x;
					yield break;
				case SQLExpressionBetween be:
					foreach (var x in Columns(be.LExpression).Concat(Columns(be.Min)).Concat(Columns(be.Max))) yield return x;
					yield break;
				case SQLExpressionInSet s:
					foreach (var x in Columns(s.LExpression).Concat(s.SetItems.SelectMany(Columns))) yield return x;
					yield break;
				case SQLExpressionLikeTemplate l:
					foreach (var x in Columns(l.LExpression).Concat(Columns(l.Like))) yield return x;
					yield break;
				case SQLExpressionExpressionItem e:
					foreach (var x in Columns(e.LExpression)) yield return x;
					yield break;
				case SQLExpressionFunction f:
					if (f.Params != null) foreach (var x in f.Params.SelectMany(Columns)) yield return x;
					yield break;
				case SQLExpressionAggregate a:
					foreach (var x in a.Params.Items.SelectMany(Columns)) yield return x;
					yield break;
				case SQLExpressionCase cs:
					foreach (var x in Columns(cs.CaseExpression).Concat(Columns(cs.ElseExpression))) yield return x;
					foreach (var item in cs.Items.OfType<SQLCaseFunctionItem>())
						foreach (var x in Columns(item.Test).Concat(Columns(item.Result))) yield return x;
					yield break;
				case AstNodeWithList list:
					foreach (var x in list.Items.SelectMany(Columns)) yield return x;
					yield break;
			}
		}

		public static void Bind(UnionSubQuery scope, AstNode node)
		{
			if (scope == null || node == null) return;
			foreach (var column in Columns(node)) BindColumn(scope, column);
		}

		private static void BindColumn(UnionSubQuery scope, SQLObjectColumn column)
		{
			bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
			string field = column.NonQualifiedNameNames;
			var qualifier = column.Items.Skip(1).Select(i => i is AstToken t ? t.Token : i.ToString()).Reverse().ToList();
			for (var select = scope; select != null; select = select.Owner?.Outer)
			{
				var sources = select.FromClause.AllDataSources().ToList();
				DataSource source = null;
				if (qualifier.Count > 0)
				{
					string last = qualifier[qualifier.Count - 1];
					source = sources.FirstOrDefault(s => Same(s.Alias, last) && qualifier.Count == 1)
						?? sources.OfType<DataSourceObject>().FirstOrDefault(s => string.IsNullOrEmpty(s.Alias) && NameMatches(s, qualifier));
					if (source == null) continue;
				}
				else if (column.IsStar)
				{
					return;
				}
				else
				{
					source = sources.FirstOrDefault(s => FindField(s, field) != null)
						?? sources.OfType<DataSourceQuery>().FirstOrDefault(q => q.OutputNames.Any(n => Same(n, field)));
					if (source == null && sources.Count == 1 && select == scope) source = sources[0];
					if (source == null) continue;
				}
				column.Datasource = new SQLFromSource(column.SQLContext, source);
				if (column.IsStar) return;
				var metadataField = FindField(source, field);
				column.MetadataField = metadataField;
				if (metadataField != null && !Same(metadataField.Name, field))
				{
					// Written by its alternative name: the model keeps the real name.
					column.Items[0] = new AstTokenIdentifier(column.SQLContext, metadataField.Name);
				}
				if (qualifier.Count == 1 && source is DataSourceObject dso && string.IsNullOrEmpty(dso.Alias) && dso.MetadataObject != null && !Same(qualifier[0], dso.MetadataObject.Name) && Same(qualifier[0], dso.MetadataObject.AltName))
				{
					column.Items[1] = new AstTokenIdentifier(column.SQLContext, dso.MetadataObject.Name);
				}
				return;
			}
		}

		private static bool NameMatches(DataSourceObject source, List<string> qualifier)
		{
			bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
			var parts = source.DatabaseObject.Parts.ToList();
			int n = Math.Min(parts.Count, qualifier.Count);
			bool written = Enumerable.Range(1, n).All(k => Same(parts[parts.Count - k], qualifier[qualifier.Count - k]));
			if (written) return true;
			var meta = source.MetadataObject;
			if (meta == null) return false;
			if (qualifier.Count == 1) return Same(meta.Name, qualifier[0]) || Same(meta.AltName, qualifier[0]);
			return Same(meta.Name, qualifier[qualifier.Count - 1]) && Same(meta.Schema?.Name, qualifier[qualifier.Count - 2]);
		}

		internal static MetadataField FindField(DataSource source, string name)
		{
			var meta = source.MetadataObject;
			if (meta == null) return null;
			var fields = meta.Items.Fields;
			return fields.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
				?? fields.FirstOrDefault(f => string.Equals(f.AltName, name, StringComparison.OrdinalIgnoreCase));
		}
	}

	/// <summary>Collects output columns, objects and fields of a query.</summary>
	internal static class SqlStatistics
	{
		public static void Collect(SubQuery query, QueryStatistics stats)
		{
			var first = query.FirstSelect();
			if (first != null)
			{
				foreach (var row in first.QueryColumnList.Items.Where(r => r.Select && r.Expression != null))
				{
					var column = row.ExpressionColumnAST;
					if (column != null && column.IsStar)
					{
						var sources = column.Datasource?.Data is DataSource one ? new List<DataSource> { one } : first.FromClause.AllDataSources().ToList();
						foreach (var source in sources)
						{
							var fields = source.MetadataObject?.Items.Fields ?? new List<MetadataField>();
							if (fields.Count == 0)
							{
								stats.OutputColumns.Add(new StatisticsOutputColumn { Expression = row.ExpressionString, ColumnName = "*", MetadataObject = source.MetadataObject });
							}
							foreach (var f in fields)
							{
								stats.OutputColumns.Add(new StatisticsOutputColumn { Expression = source.ReferenceName + "." + f.Name, ColumnName = f.Name, MetadataObject = source.MetadataObject, MetadataField = f });
							}
						}
						continue;
					}
					string expression = string.IsNullOrEmpty(row.AggregateString) ? row.ExpressionString : row.AggregateString + "(" + row.ExpressionString + ")";
					stats.OutputColumns.Add(new StatisticsOutputColumn
					{
						Expression = expression,
						ColumnName = !string.IsNullOrEmpty(row.AliasString) ? row.AliasString : column?.NonQualifiedNameNames ?? expression,
						MetadataObject = (row.ExpressionDatasource as DataSource)?.MetadataObject,
						MetadataField = row.ExpressionField
					});
				}
			}
			foreach (var part in query.Parts) CollectObjects(part, stats);
		}

		private static void CollectObjects(UnionSubQuery select, QueryStatistics stats)
		{
			foreach (var source in select.FromClause.AllDataSources())
			{
				if (source is DataSourceObject o)
				{
					stats.UsedDatabaseObjects.Add(new StatisticsDatabaseObject { ObjectName = o.DatabaseObject, MetadataObject = o.MetadataObject });
				}
				else if (source is DataSourceQuery q)
				{
					foreach (var part in q.Query.Parts) CollectObjects(part, stats);
				}
			}
			var nodes = select.QueryColumnList.Items.Select(r => r.Expression)
				.Concat(select.ExtraWhere).Concat(select.ExtraHaving)
				.Concat(select.FromClause.Links.Select(l => l.LinkExpression));
			foreach (var column in nodes.SelectMany(SqlBinder.Columns))
			{
				if (column.MetadataField != null && !stats.UsedDatabaseObjectFields.Any(f => f.MetadataField == column.MetadataField))
				{
					stats.UsedDatabaseObjectFields.Add(new StatisticsDatabaseObjectField { ObjectName = column, MetadataField = column.MetadataField });
				}
			}
		}

		/// <summary>The fields of one table source used in its select.</summary>
		public static void CollectFieldsOf(DataSourceObject source, QueryStatistics stats)
		{
			var select = source.Parent?.Owner;
			if (select == null) return;
			var all = new QueryStatistics();
			CollectObjects(select, all);
			foreach (var field in all.UsedDatabaseObjectFields.Where(f => f.ObjectName.Datasource?.Data == source)) stats.UsedDatabaseObjectFields.Add(field);
		}
	}
}
