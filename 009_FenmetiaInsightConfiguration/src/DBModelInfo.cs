/*
 * Root of a database model: a default schema plus arrays of constants, tables and relationships.
 * Each array is serialized as a wrapper element (Constants, DataTables, Relationships) with one
 * child element per item.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Configuration;
using Fenmetia.Insight.Configuration;

namespace Fenmetia.Insight.Configuration
{
	public class DBModelInfo : NamedConfigurationNode, IDBModel
	{
		#region Declarations
		string _DefaultSchema;
		DBConstantInfo[] _DBConstantInfos;
		DBTableInfo[] _DBTableInfos;
		RelationshipInfo[] _Relationships;
		#endregion

		public DBModelInfo()
		{
		}

		[XmlAttribute]
		public string DefaultSchema
		{
			get { return _DefaultSchema; }
			set { _DefaultSchema = value; }
		}

		[XmlArray("Constants"), XmlArrayItem("Constant")]
		public DBConstantInfo[] DBConstantInfos
		{
			get { return _DBConstantInfos; }
			set { _DBConstantInfos = value; }
		}

		[XmlArray("DataTables"), XmlArrayItem("DataTable")]
		public DBTableInfo[] DBTableInfos
		{
			get { return _DBTableInfos; }
			set { _DBTableInfos = value; }
		}

		[XmlArray("Relationships"), XmlArrayItem("Relationship")]
		public RelationshipInfo[] Relationships
		{
			get { return _Relationships; }
			set { _Relationships = value; }
		}

		#region IDBModel Members

		string IDBModel.DefaultSchema
		{
			get { return DefaultSchema; }
		}

		/// <summary>
		/// Array covariance lets these getters return the info arrays as interface sequences
		/// without copying. When a wrapper element is missing from the XML, the array stays null,
		/// and callers receive null rather than an empty sequence.
		/// </summary>
		IEnumerable<IDBTable> IDBModel.DBTables
		{
			get { return DBTableInfos; }
		}

		IEnumerable<IRelationship> IDBModel.Relationships
		{
			get { return Relationships; }
		}

		IEnumerable<IDBConstant> IDBModel.DBConstants
		{
			get { return DBConstantInfos; }
		}
		#endregion
	}
}
