// Stand-in for the ActiveQueryBuilder component (ActiveDatabaseSoftware.ActiveQueryBuilder):
// the parsed SQL expression tree the configuration library walks and compares.
// Written from its callers in 009 (ActiveQueryBuilderHelper, DBModel, CriteriaItemManager).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace ActiveDatabaseSoftware.ActiveQueryBuilder
{
	/// <summary>Holds the dialect a tree was parsed with.</summary>
	public class BaseSQLContext
	{
		public BaseSQLContext() : this(null) { }

		public BaseSQLContext(BaseSyntaxProvider syntaxProvider)
		{
			SyntaxProvider = syntaxProvider ?? new GenericSyntaxProvider();
		}

		public BaseSyntaxProvider SyntaxProvider { get; set; }
	}

	public class SQLParsingException : Exception
	{
		public SQLParsingException(string message) : base(message) { }
		public SQLParsingException(string message, int position) : base(message + " (at position " + position + ")") { Position = position; }
		public int Position { get; }
	}

	public abstract class AstNode
	{
		protected AstNode(BaseSQLContext sqlContext)
		{
			SQLContext = sqlContext ?? new BaseSQLContext();
		}

		public BaseSQLContext SQLContext { get; internal set; }

		/// <summary>A deep copy of the node bound to the given context.</summary>
		public abstract AstNode Clone(BaseSQLContext sqlContext);

		internal abstract void Write(SqlWriter w);

		/// <summary>Operator precedence used to bracket children when writing.</summary>
		internal virtual int Precedence => 100;

		public override string ToString()
		{
			var w = new SqlWriter(SqlFormat.Plain(SQLContext.SyntaxProvider));
			Write(w);
			return w.ToString();
		}

		internal static AstNode CloneOf(AstNode node, BaseSQLContext ctx) => node?.Clone(ctx);
	}

	public class AstToken : AstNode
	{
		public AstToken(BaseSQLContext sqlContext, string token) : base(sqlContext)
		{
			Token = token;
		}

		public string Token { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) => new AstToken(sqlContext, Token);

		internal override void Write(SqlWriter w) => w.Raw(Token);

		public override string ToString() => Token;
	}

	/// <summary>An identifier: <see cref="AstToken.Token"/> is the bare name, quoted on output when needed.</summary>
	public class AstTokenIdentifier : AstToken
	{
		private string _quoteOpen;
		private string _quoteClose;

		public AstTokenIdentifier(BaseSQLContext sqlContext, string token) : base(sqlContext, token) { }

		/// <summary>Keeps the quotes the name was written with, so it is written back the same way.</summary>
		internal void SetQuotes(string open, string close)
		{
			_quoteOpen = open;
			_quoteClose = close;
		}

		public override AstNode Clone(BaseSQLContext sqlContext)
		{
			var copy = new AstTokenIdentifier(sqlContext, Token);
			copy.SetQuotes(_quoteOpen, _quoteClose);
			return copy;
		}

		internal override void Write(SqlWriter w)
		{
			if (_quoteOpen != null && !string.IsNullOrEmpty(Token)) w.Raw(_quoteOpen + Token.Replace(_quoteClose, _quoteClose + _quoteClose) + _quoteClose);
			else w.Identifier(Token);
		}
	}

	public class AstNodeWithList : AstNode, IEnumerable<AstNode>
	{
		public AstNodeWithList(BaseSQLContext sqlContext) : base(sqlContext) { }

		public List<AstNode> Items { get; } = new List<AstNode>();

		public int Count => Items.Count;

		public AstNode this[int index] => Items[index];

		public void Add(AstNode node) => Items.Add(node);

		public IEnumerator<AstNode> GetEnumerator() => Items.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

		public override AstNode Clone(BaseSQLContext sqlContext)
		{
			var copy = (AstNodeWithList)CreateEmpty(sqlContext);
			foreach (var item in Items) copy.Items.Add(item.Clone(sqlContext));
			return copy;
		}

		protected virtual AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new AstNodeWithList(sqlContext);

		internal override void Write(SqlWriter w)
		{
			for (int i = 0; i < Items.Count; i++)
			{
				if (i > 0) w.Raw(", ");
				Items[i].Write(w);
			}
		}
	}

	/// <summary>
	/// A dotted name. Items hold the parts from the innermost out: Items[0] is the object or field
	/// name, Items[1] its owner (table or schema), and so on.
	/// </summary>
	public class SQLQualifiedName : AstNodeWithList
	{
		public SQLQualifiedName(BaseSQLContext sqlContext) : base(sqlContext) { }

		internal static SQLQualifiedName FromParts<T>(BaseSQLContext ctx, IEnumerable<string> outerToInner) where T : SQLQualifiedName
		{
			var name = (T)Activator.CreateInstance(typeof(T), ctx);
			foreach (var part in outerToInner.Reverse()) name.Items.Add(new AstTokenIdentifier(ctx, part));
			return name;
		}

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLQualifiedName(sqlContext);

		/// <summary>The parts from the outermost in (schema, table, field); empty outer parts are left out.</summary>
		internal IEnumerable<string> Parts => Items.AsEnumerable().Reverse().Select(PartText).SkipWhile(string.IsNullOrEmpty);

		private static string PartText(AstNode n) => n is AstToken t ? t.Token : n.ToString();

		/// <summary>The full dotted name, quoting parts that need it.</summary>
		public string QualifiedName
		{
			get
			{
				var w = new SqlWriter(SqlFormat.Plain(SQLContext.SyntaxProvider));
				WriteName(w);
				return w.ToString();
			}
		}

		public string QualifiedNameForServer => QualifiedName;

		/// <summary>The innermost part, unquoted.</summary>
		public string NonQualifiedNameNames => Items.Count == 0 ? string.Empty : PartText(Items[0]);

		internal void WriteName(SqlWriter w)
		{
			int outer = Items.Count - 1;
			while (outer > 0 && string.IsNullOrEmpty(PartText(Items[outer]))) outer--;
			for (int i = outer; i >= 0; i--)
			{
				Items[i].Write(w);
				if (i > 0) w.Raw(".");
			}
		}

		internal override void Write(SqlWriter w) => WriteName(w);
	}

	public class SQLDatabaseObject : SQLQualifiedName
	{
		public SQLDatabaseObject(BaseSQLContext sqlContext) : base(sqlContext) { }

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLDatabaseObject(sqlContext);
	}

	/// <summary>The data source a column or FROM entry is bound to.</summary>
	public class SQLFromSource : AstNode
	{
		public SQLFromSource(BaseSQLContext sqlContext, DataSourceBase data) : base(sqlContext)
		{
			Data = data;
		}

		public DataSourceBase Data { get; internal set; }

		public MetadataObject MetadataObject => (Data as DataSource)?.MetadataObject;

		public override AstNode Clone(BaseSQLContext sqlContext) => new SQLFromSource(sqlContext, Data);

		internal override void Write(SqlWriter w) => w.Raw(Data?.DataSourceName ?? string.Empty);
	}

	/// <summary>A column reference; Items[0] is the field name (or *), the rest its table qualifier.</summary>
	public class SQLObjectColumn : SQLQualifiedName
	{
		public SQLObjectColumn(BaseSQLContext sqlContext) : base(sqlContext) { }

		public MetadataField MetadataField { get; set; }

		public SQLFromSource Datasource { get; set; }

		internal bool IsStar => NonQualifiedNameNames == "*";

		public override AstNode Clone(BaseSQLContext sqlContext)
		{
			var copy = new SQLObjectColumn(sqlContext) { MetadataField = MetadataField, Datasource = Datasource };
			foreach (var item in Items) copy.Items.Add(item.Clone(sqlContext));
			return copy;
		}

		internal override void Write(SqlWriter w) => w.Column(this);
	}

	public class SQLExpressionColumn : AstNode
	{
		public SQLExpressionColumn(BaseSQLContext sqlContext) : base(sqlContext) { }

		public SQLObjectColumn Column { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionColumn(sqlContext) { Column = (SQLObjectColumn)Column?.Clone(sqlContext) };

		internal override void Write(SqlWriter w) => Column?.Write(w);
	}

	/// <summary>A literal: number, string, NULL, TRUE/FALSE.</summary>
	public class SQLExpressionConstant : AstNodeWithList
	{
		public SQLExpressionConstant(BaseSQLContext sqlContext) : base(sqlContext) { }

		public SQLExpressionConstant(BaseSQLContext sqlContext, string text) : base(sqlContext)
		{
			Items.Add(new AstToken(sqlContext, text));
		}

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLExpressionConstant(sqlContext);

		internal override void Write(SqlWriter w)
		{
			for (int i = 0; i < Items.Count; i++)
			{
				if (i > 0) w.Raw(" ");
				Items[i].Write(w);
			}
		}
	}

	public class SQLExpressionParameter : AstNode
	{
		public SQLExpressionParameter(BaseSQLContext sqlContext, string name) : base(sqlContext)
		{
			Name = name;
		}

		public string Name { get; }

		public override AstNode Clone(BaseSQLContext sqlContext) => new SQLExpressionParameter(sqlContext, Name);

		internal override void Write(SqlWriter w) => w.Raw(Name);
	}

	public class SQLOperator : AstNode
	{
		public SQLOperator(BaseSQLContext sqlContext, string operatorName) : base(sqlContext)
		{
			OperatorName = operatorName;
		}

		public string OperatorName { get; }

		public override AstNode Clone(BaseSQLContext sqlContext) => new SQLOperator(sqlContext, OperatorName);

		internal override void Write(SqlWriter w) => w.KeywordOrSymbol(OperatorName);
	}

	/// <summary>Base of the expressions that have a left operand.</summary>
	public abstract class SQLExpressionExpressionItem : AstNode
	{
		protected SQLExpressionExpressionItem(BaseSQLContext sqlContext) : base(sqlContext) { }

		public AstNode LExpression { get; set; }

		internal void WriteOperand(SqlWriter w, AstNode operand, bool strict)
		{
			if (operand == null) return;
			bool bracket = strict ? operand.Precedence <= Precedence : operand.Precedence < Precedence;
			if (bracket) w.Raw("(");
			operand.Write(w);
			if (bracket) w.Raw(")");
		}
	}

	public class SQLExpressionOperatorBinary : SQLExpressionExpressionItem
	{
		public SQLExpressionOperatorBinary(BaseSQLContext sqlContext, string operatorName) : base(sqlContext)
		{
			OperatorObj = new SQLOperator(sqlContext, operatorName);
		}

		public SQLOperator OperatorObj { get; set; }

		public AstNode RExpression { get; set; }

		internal override int Precedence => SqlParser.BinaryPrecedence(OperatorObj.OperatorName);

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionOperatorBinary(sqlContext, OperatorObj.OperatorName) { LExpression = CloneOf(LExpression, sqlContext), RExpression = CloneOf(RExpression, sqlContext) };

		internal override void Write(SqlWriter w)
		{
			WriteOperand(w, LExpression, false);
			w.Raw(" ");
			OperatorObj.Write(w);
			w.Raw(" ");
			WriteOperand(w, RExpression, true);
		}
	}

	/// <summary>NOT x, -x, +x.</summary>
	public class SQLExpressionOperatorUnary : SQLExpressionExpressionItem
	{
		public SQLExpressionOperatorUnary(BaseSQLContext sqlContext, string operatorName) : base(sqlContext)
		{
			OperatorObj = new SQLOperator(sqlContext, operatorName);
		}

		public SQLOperator OperatorObj { get; set; }

		internal override int Precedence => OperatorObj.OperatorName.Equals("NOT", StringComparison.OrdinalIgnoreCase) ? 3 : 7;

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionOperatorUnary(sqlContext, OperatorObj.OperatorName) { LExpression = CloneOf(LExpression, sqlContext) };

		internal override void Write(SqlWriter w)
		{
			OperatorObj.Write(w);
			if (Precedence == 3) w.Raw(" ");
			WriteOperand(w, LExpression, false);
		}
	}

	public class SQLExpressionTypeCast : SQLExpressionExpressionItem
	{
		public SQLExpressionTypeCast(BaseSQLContext sqlContext) : base(sqlContext) { }

		public AstNode CastToType { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionTypeCast(sqlContext) { LExpression = CloneOf(LExpression, sqlContext), CastToType = CloneOf(CastToType, sqlContext) };

		internal override void Write(SqlWriter w)
		{
			w.Keyword("CAST");
			w.Raw("(");
			LExpression?.Write(w);
			w.Raw(" ");
			w.Keyword("AS");
			w.Raw(" ");
			CastToType?.Write(w);
			w.Raw(")");
		}
	}

	public class SQLExpressionBetween : SQLExpressionExpressionItem
	{
		public SQLExpressionBetween(BaseSQLContext sqlContext) : base(sqlContext) { }

		public AstNode Min { get; set; }
		public AstNode Max { get; set; }
		public bool Not { get; set; }

		internal override int Precedence => 4;

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionBetween(sqlContext) { LExpression = CloneOf(LExpression, sqlContext), Min = CloneOf(Min, sqlContext), Max = CloneOf(Max, sqlContext), Not = Not };

		internal override void Write(SqlWriter w)
		{
			WriteOperand(w, LExpression, true);
			w.Raw(" ");
			if (Not) { w.Keyword("NOT"); w.Raw(" "); }
			w.Keyword("BETWEEN");
			w.Raw(" ");
			WriteOperand(w, Min, true);
			w.Raw(" ");
			w.Keyword("AND");
			w.Raw(" ");
			WriteOperand(w, Max, true);
		}
	}

	public class SQLExpressionInSet : SQLExpressionExpressionItem
	{
		public SQLExpressionInSet(BaseSQLContext sqlContext) : base(sqlContext) { }

		public List<AstNode> SetItems { get; } = new List<AstNode>();
		public bool Not { get; set; }

		internal override int Precedence => 4;

		public override AstNode Clone(BaseSQLContext sqlContext)
		{
			var copy = new SQLExpressionInSet(sqlContext) { LExpression = CloneOf(LExpression, sqlContext), Not = Not };
			copy.SetItems.AddRange(SetItems.Select(i => i.Clone(sqlContext)));
			return copy;
		}

		internal override void Write(SqlWriter w)
		{
			WriteOperand(w, LExpression, true);
			w.Raw(" ");
			if (Not) { w.Keyword("NOT"); w.Raw(" "); }
			w.Keyword("IN");
			w.Raw(" (");
			for (int i = 0; i < SetItems.Count; i++)
			{
				if (i > 0) w.Raw(", ");
				var item = SetItems[i];
				if (item is SQLExpressionSubQuery sub) sub.WriteBare(w); else item.Write(w);
			}
			w.Raw(")");
		}
	}

	public class SQLExpressionLikeTemplate : SQLExpressionExpressionItem
	{
		public SQLExpressionLikeTemplate(BaseSQLContext sqlContext) : base(sqlContext) { }

		/// <summary>The pattern.</summary>
		public AstNode Like { get; set; }

		/// <summary>LIKE or NOT LIKE (or ILIKE).</summary>
		public string LikeOperator { get; set; } = "LIKE";

		public AstNode Escape { get; set; }

		internal override int Precedence => 4;

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionLikeTemplate(sqlContext) { LExpression = CloneOf(LExpression, sqlContext), Like = CloneOf(Like, sqlContext), LikeOperator = LikeOperator, Escape = CloneOf(Escape, sqlContext) };

		internal override void Write(SqlWriter w)
		{
			WriteOperand(w, LExpression, true);
			w.Raw(" ");
			w.Keyword(LikeOperator);
			w.Raw(" ");
			WriteOperand(w, Like, true);
			if (Escape != null)
			{
				w.Raw(" ");
				w.Keyword("ESCAPE");
				w.Raw(" ");
				Escape.Write(w);
			}
		}
	}

	/// <summary>x IS [NOT] NULL.</summary>
	public class SQLExpressionIsNull : SQLExpressionExpressionItem
	{
		public SQLExpressionIsNull(BaseSQLContext sqlContext) : base(sqlContext) { }

		public bool Not { get; set; }

		internal override int Precedence => 4;

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionIsNull(sqlContext) { LExpression = CloneOf(LExpression, sqlContext), Not = Not };

		internal override void Write(SqlWriter w)
		{
			WriteOperand(w, LExpression, true);
			w.Raw(" ");
			w.Keyword(Not ? "IS NOT NULL" : "IS NULL");
		}
	}

	public class SQLExpressionItemWithList : AstNodeWithList
	{
		public SQLExpressionItemWithList(BaseSQLContext sqlContext) : base(sqlContext) { }

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLExpressionItemWithList(sqlContext);
	}

	/// <summary>Conditions joined by AND.</summary>
	public class SQLExpressionAnd : SQLExpressionItemWithList
	{
		public SQLExpressionAnd(BaseSQLContext sqlContext) : base(sqlContext) { }

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLExpressionAnd(sqlContext);

		internal override int Precedence => 2;

		internal override void Write(SqlWriter w) => WriteJoined(w, "AND");

		internal void WriteJoined(SqlWriter w, string keyword)
		{
			for (int i = 0; i < Items.Count; i++)
			{
				if (i > 0) { w.Raw(" "); w.Keyword(keyword); w.Raw(" "); }
				bool bracket = Items[i].Precedence <= Precedence;
				if (bracket) w.Raw("(");
				Items[i].Write(w);
				if (bracket) w.Raw(")");
			}
		}
	}

	/// <summary>Conditions joined by OR.</summary>
	public class SQLExpressionOr : SQLExpressionAnd
	{
		public SQLExpressionOr(BaseSQLContext sqlContext) : base(sqlContext) { }

		protected override AstNodeWithList CreateEmpty(BaseSQLContext sqlContext) => new SQLExpressionOr(sqlContext);

		internal override int Precedence => 1;

		internal override void Write(SqlWriter w) => WriteJoined(w, "OR");
	}

	/// <summary>CASE [operand] WHEN .. THEN .. [ELSE ..] END; Items are the WHEN branches.</summary>
	public class SQLExpressionCase : SQLExpressionItemWithList
	{
		public SQLExpressionCase(BaseSQLContext sqlContext) : base(sqlContext) { }

		public AstNode CaseExpression { get; set; }
		public AstNode ElseExpression { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext)
		{
			var copy = new SQLExpressionCase(sqlContext) { CaseExpression = CloneOf(CaseExpression, sqlContext), ElseExpression = CloneOf(ElseExpression, sqlContext) };
			foreach (var item in Items) copy.Items.Add(item.Clone(sqlContext));
			return copy;
		}

		internal override void Write(SqlWriter w)
		{
			w.Keyword("CASE");
			if (CaseExpression != null) { w.Raw(" "); CaseExpression.Write(w); }
			foreach (var item in Items) { w.Raw(" "); item.Write(w); }
			if (ElseExpression != null) { w.Raw(" "); w.Keyword("ELSE"); w.Raw(" "); ElseExpression.Write(w); }
			w.Raw(" ");
			w.Keyword("END");
		}
	}

	public class SQLCaseFunctionItem : AstNode
	{
		public SQLCaseFunctionItem(BaseSQLContext sqlContext) : base(sqlContext) { }

		public AstNode Test { get; set; }
		public AstNode Result { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLCaseFunctionItem(sqlContext) { Test = CloneOf(Test, sqlContext), Result = CloneOf(Result, sqlContext) };

		internal override void Write(SqlWriter w)
		{
			w.Keyword("WHEN");
			w.Raw(" ");
			Test?.Write(w);
			w.Raw(" ");
			w.Keyword("THEN");
			w.Raw(" ");
			Result?.Write(w);
		}
	}

	/// <summary>A call of a scalar function; Params is null for a name used without brackets.</summary>
	public class SQLExpressionFunction : AstNode
	{
		public SQLExpressionFunction(BaseSQLContext sqlContext) : base(sqlContext) { }

		public SQLQualifiedName Name { get; set; }
		public List<AstNode> Params { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionFunction(sqlContext) { Name = (SQLQualifiedName)Name?.Clone(sqlContext), Params = Params?.Select(p => p.Clone(sqlContext)).ToList() };

		internal override void Write(SqlWriter w)
		{
			w.Raw(Name?.QualifiedName ?? string.Empty);
			if (Params == null) return;
			w.Raw("(");
			for (int i = 0; i < Params.Count; i++)
			{
				if (i > 0) w.Raw(", ");
				Params[i].Write(w);
			}
			w.Raw(")");
		}
	}

	/// <summary>SUM, AVG, MIN, MAX or COUNT over its parameters.</summary>
	public class SQLExpressionAggregate : AstNode
	{
		public SQLExpressionAggregate(BaseSQLContext sqlContext) : base(sqlContext)
		{
			Params = new AstNodeWithList(sqlContext);
		}

		public AstToken Name { get; set; }
		public AstNodeWithList Params { get; set; }
		public bool Distinct { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) =>
			new SQLExpressionAggregate(sqlContext) { Name = (AstToken)Name?.Clone(sqlContext), Params = (AstNodeWithList)Params.Clone(sqlContext), Distinct = Distinct };

		internal override void Write(SqlWriter w)
		{
			w.Keyword(Name?.Token ?? string.Empty);
			w.Raw("(");
			if (Distinct) { w.Keyword("DISTINCT"); w.Raw(" "); }
			Params.Write(w);
			w.Raw(")");
		}
	}

	/// <summary>A bracketed sub-select inside an expression, or EXISTS (sub-select).</summary>
	public class SQLExpressionSubQuery : AstNode
	{
		public SQLExpressionSubQuery(BaseSQLContext sqlContext, SubQuery query) : base(sqlContext)
		{
			Query = query;
		}

		public SubQuery Query { get; }
		public bool Exists { get; set; }

		public override AstNode Clone(BaseSQLContext sqlContext) => new SQLExpressionSubQuery(sqlContext, Query) { Exists = Exists };

		internal void WriteBare(SqlWriter w) => w.Raw(Query.Build(w.Format.Inline()));

		internal override void Write(SqlWriter w)
		{
			if (Exists) { w.Keyword("EXISTS"); w.Raw(" "); }
			w.Raw("(");
			WriteBare(w);
			w.Raw(")");
		}
	}
}
