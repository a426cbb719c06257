using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	/// <summary>
	/// Defines a lookup relationship for a database table, used
	/// when a stored procedure returns an ID number for one table
	/// but the end user would like to have that presented as a
	/// value from another table instead.
	/// </summary>
	public class DBLookupInfo : ConfigurationNode
	{
		private DBColumnInfo[] _DBColumnInfos;

		/// <summary>
		/// Serialized as a LookupColumns element with LookupColumn children; null when the
		/// configuration lists none.
		/// </summary>
		[XmlArray("LookupColumns")]
		[XmlArrayItem("LookupColumn")]
		public DBColumnInfo[] DBColumnInfos
		{
			get
			{
				return _DBColumnInfos;
			}
			set
			{
				_DBColumnInfos = value;
			}
		}
	}
}
