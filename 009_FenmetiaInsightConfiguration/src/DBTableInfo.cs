using System.Xml.Serialization;
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
	/// <summary>
	/// Represents information about a particular DBModel table used to design
	/// a report layout.
	/// </summary>
	[XmlRoot("DataTable")]
	public class DBTableInfo : NamedConfigurationNode, IDBTable
	{
		#region Declarations
		string _Inherits;
		string _Schema;
		string _TableName;
		string _AlternativeName = null;
		string _Alias = null;
		string _Description;
		string _Visible;
		/// <summary>
		/// This is ExpressionInfo, not the DBExpressionInfo that columns use, so the two kinds of
		/// expression are not interchangeable.
		/// </summary>
		ExpressionInfo _Expression;
		DBColumnInfo[] _DBColumnInfos;
		DBLookupInfo[] _DBLookupInfos;
		#endregion

		/// <summary>
		/// Initializes a new instance of the DBTableInfo class.
		/// </summary>
		public DBTableInfo()
		{

		}

		/// <summary>
		/// Gets or sets the table to inherit from.
		/// </summary>
		[XmlAttribute]
		public string Inherits
		{
			get { return _Inherits; }
			set { _Inherits = value; }
		}

		/// <summary>
		/// Gets or sets the table schema.
		/// </summary>
		[XmlAttribute]
		public string Schema
		{
			get { return _Schema; }
			set { _Schema = value; }
		}

		/// <summary>
		/// Gets or sets the table name.
		/// </summary>
		[XmlAttribute]
		public string TableName
		{
			get { return _TableName; }
			set { _TableName = value; }
		}

		/// <summary>
		/// Gets or sets an alternative table name defined by
		/// the user.
		/// </summary>
		[XmlAttribute]
		public string AlternativeName
		{
			get { return _AlternativeName; }
			set { _AlternativeName = value; }
		}
		
		/// <summary>
		/// Gets or sets an alias for the table defined by
		/// the user.
		/// </summary>
		[XmlAttribute]
		public string Alias
		{
			get { return _Alias; }
			set { _Alias = value; }
		}
		
		/// <summary>
		/// Gets or sets the description for the table,
		/// typically defined by a property file.
		/// </summary>
		[XmlAttribute]
		public string Description
		{
			get { return _Description; }
			set { _Description = value; }
		}

		/// <summary>
		/// Gets or sets the visibility defined by the
		/// user.
		/// </summary>
		[XmlAttribute]
		[IntellisenseValues("true", "false")]
		public string Visible
		{
			get { return _Visible; }
			set { _Visible = value; }
		}

		/// <summary>
		/// Gets or sets the expression information for the table.
		/// </summary>
		[XmlElement]
		public ExpressionInfo Expression
		{
			get { return _Expression; }
			set { _Expression = value; }
		}

		/// <summary>
		/// Gets or sets an array of columns for the table.
		/// </summary>
		[XmlArray("DataColumns"), XmlArrayItem("DataColumn")]
		public DBColumnInfo[] DBColumnInfos
		{
			get { return _DBColumnInfos; }
			set { _DBColumnInfos = value; }
		}

		/// <summary>
		/// Gets or sets an array of lookups for the table.
		/// </summary>
		[XmlArray("DataLookups"), XmlArrayItem("DataLookup")]
		public DBLookupInfo[] DBLookupInfos
		{
			get { return _DBLookupInfos; }
			set { _DBLookupInfos = value; }
		}

		#region IDBTable Members

		/// <summary>
		/// Passes the DBColumnInfos array through unchanged; it is null when the XML has no
		/// DataColumns element.
		/// </summary>
		IEnumerable<IDBColumn> IDBTable.DBColumns
		{
			get { return DBColumnInfos; }
		}

		string IDBTable.Alias
		{
			get { return Alias;}
		}

		string IDBTable.AlternativeName
		{
			get { return AlternativeName; }
		}

		ExpressionInfo IDBTable.Expression
		{
			get { return this.Expression; }
		}

		string IDBTable.Description
		{
			get { return Description; }
		}

		string IDBTable.Schema
		{
			get { return Schema; }
		}

		string IDBTable.TableName
		{
			get { return TableName; }
		}

		string IDBTable.Visible
		{
			get { return Visible; }
		}


		/// <summary>
		/// Unlike the columns, lookups are exposed as the concrete DBLookupInfo type rather than
		/// through an interface.
		/// </summary>
		IEnumerable<DBLookupInfo> IDBTable.DBLookupInfos
		{
			get { return DBLookupInfos; }
		}

		string IDBTable.Inherits
		{
			get { return Inherits; }
		}
		#endregion
	}
}
