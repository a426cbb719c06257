/*
 * Column settings for a DBModel table, read from and written to XML by XmlSerializer: almost every
 * property is an attribute, while Expression and AliasQuery are child elements. Each property is a
 * plain field-backed get/set, so any attribute missing from the XML keeps the value set by the
 * field initializer or constructor. The explicit IDBColumn members return the same values as
 * read-only views. The Order override feeds ColumnOrder to code that works on the base node type.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	/// <summary>
	/// Represents information about a particular DBModel Column.
	/// </summary>
	public class DBColumnInfo : NamedConfigurationNode, IDBColumn
	{
		#region Declarations
		bool _ApplySourceFormat = false;
		string _AlternativeName = null;
		string _Alias = null;
		string _DataType = null;
		int _DisplayWidth = 0;
		DBExpressionInfo _Expression = null;
		string _AliasQuery;
		string _Description = null;
		string _FormatString = null;
		string _Visible = null;
		/// <summary>
		/// Aggregate, HorizontalAlign and VerticalAlign are enums with no initializer, so a missing
		/// attribute leaves each at its zero value.
		/// </summary>
		ColumnAggregate _Aggregate;
		string _Formula = null;
		string _GrandTotalFormula = null;
		HorizontalAlign _HorizontalAlign;
		VerticalAlign _VerticalAlign;
		string _Url = null;
		int _ColumnOrder;
		#endregion

		/// <summary>
		/// Intializes the DBColumnInfo.
		/// </summary>
		public DBColumnInfo()
		{
			// XmlSerializer runs this constructor before it applies attributes, so a column with
			// no ColumnOrder attribute keeps int.MaxValue. Under an ascending sort on Order, such
			// columns come after every column that has an explicit order.
			ColumnOrder = int.MaxValue;
		}

		[XmlAttribute]
		public bool ApplySourceFormat
		{
			get { return _ApplySourceFormat; }
			set { _ApplySourceFormat = value; }
		}

		[XmlAttribute]
		public string AlternativeName
		{
			get { return _AlternativeName; }
			set { _AlternativeName = value; }
		}

		[XmlAttribute]
		public string Alias
		{
			get { return _Alias; }
			set { _Alias = value; }
		}

		[XmlAttribute]
		public string DataType
		{
			get { return _DataType; }
			set { _DataType = value; }
		}

		[XmlAttribute]
		public int DisplayWidth
		{
			get { return _DisplayWidth; }
			set { _DisplayWidth = value; }
		}

		[XmlElement]
		public DBExpressionInfo Expression
		{
			get { return _Expression; }
			set { _Expression = value; }
		}

		/// <summary>
		/// AliasQuery is a child element rather than an attribute, so its text can hold markup
		/// characters and line breaks.
		/// </summary>
		[XmlElement]
		public string AliasQuery
		{
			get { return _AliasQuery; }
			set { _AliasQuery = value; }
		}

		[XmlAttribute]
		public string Description
		{
			get { return _Description; }
			set { _Description = value; }
		}

		[XmlAttribute]
		public string FormatString
		{
			get { return _FormatString; }
			set { _FormatString = value; }
		}

		/// <summary>
		/// Visible is a string, not a bool, so it can tell a missing attribute (null) apart from an
		/// explicit value.
		/// </summary>
		[XmlAttribute]
		public string Visible
		{
			get { return _Visible; }
			set { _Visible = value; }
		}

		[XmlAttribute]
		public ColumnAggregate Aggregate
		{
			get { return _Aggregate; }
			set { _Aggregate = value; }
		}

		[XmlAttribute]
		public string Formula
		{
			get { return _Formula; }
			set { _Formula = value; }
		}

		[XmlAttribute]
		public string GrandTotalFormula
		{
			get { return _GrandTotalFormula; }
			set { _GrandTotalFormula = value; }
		}

		[XmlAttribute]
		public HorizontalAlign HorizontalAlign
		{
			get { return _HorizontalAlign; }
			set { _HorizontalAlign = value; }
		}

		[XmlAttribute]
		public VerticalAlign VerticalAlign
		{
			get { return _VerticalAlign; }
			set { _VerticalAlign = value; }
		}

		[XmlAttribute]
		public string Url
		{
			get { return _Url; }
			set { _Url = value; }
		}

		[XmlAttribute]
		public int ColumnOrder
		{
			get { return _ColumnOrder; }
			set { _ColumnOrder = value; }
		}

		#region IDBColumn Members
		/// <summary>
		/// Returns the ColumnOrder setting.
		/// </summary>
		internal override int Order
		{
			// Order simply returns ColumnOrder, so setting ColumnOrder also changes the order the
			// base class reports.
			get { return ColumnOrder; }
		}
		/// <summary>
		/// These members have getters only, so code holding an IDBColumn can read the settings but
		/// cannot change them.
		/// </summary>
		string IDBColumn.Alias
		{
			get { return Alias; }
		}

		string IDBColumn.AlternativeName
		{
			get { return AlternativeName; }
		}

		string IDBColumn.DataType
		{
			get { return DataType; }
		}

		string IDBColumn.Description
		{
			get { return Description; }
		}

		int IDBColumn.DisplayWidth
		{
			get { return DisplayWidth; }
		}

		DBExpressionInfo IDBColumn.Expression
		{
			get { return this.Expression; }
		}

		string IDBColumn.FormatString
		{
			get { return FormatString; }
		}

		string IDBColumn.Visible
		{
			get { return Visible; }
		}

		ColumnAggregate IDBColumn.Aggregate
		{
			get { return this.Aggregate; }
		}

		string IDBColumn.Formula
		{
			get { return Formula; }
		}

		string IDBColumn.GrandTotalFormula
		{
			get { return GrandTotalFormula; }
		}

		HorizontalAlign IDBColumn.HorizontalAlign
		{
			get { return this.HorizontalAlign; }
		}

		VerticalAlign IDBColumn.VerticalAlign
		{
			get { return this.VerticalAlign; }
		}

		string IDBColumn.Url
		{
			get { return Url; }
		}

		bool IDBColumn.ApplySourceFormat
		{
			get { return ApplySourceFormat; }
		}

		int IDBColumn.ColumnOrder
		{
			get { return ColumnOrder; }
		}
		#endregion
	}
}
