using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	/// <summary>
	/// Represents a filter used to limit the schemas and objects to be
	/// included in the resulting model.
	/// </summary>
	public class MetaDataFilterInfo : ConfigurationNode, IMetaDataFilter
	{
		#region Declarations
		bool _Exclude;
		string _SchemaMask;
		string _ObjectMask;
		#endregion

		/// <summary>
		/// Initializes a new instance of the MetaDataFilterInfo class.
		/// </summary>
		public MetaDataFilterInfo()
		{
		}

		/// <summary>
		/// Gets or sets a value to determine whether the
		/// metatdata should be included or excluded.
		/// </summary>
		[XmlAttribute()]
		public bool Exclude
		{
			get { return _Exclude; }
			set { _Exclude = value; }
		}

		/// <summary>
		/// Gets or sets the schema mask.  Wildcards accepted.
		/// </summary>
		[XmlAttribute()]
		public string SchemaMask
		{
			get { return _SchemaMask; }
			set { _SchemaMask = value; }
		}

		/// <summary>
		/// Gets or sets the object mask.  Wildcards accepted.
		/// </summary>
		[XmlAttribute()]
		public string ObjectMask
		{
			get { return _ObjectMask; }
			set { _ObjectMask = value; }
		}

		/// <summary>
		/// Returns a string representation of the object.
		/// </summary>
		public override string ToString()
		{
			string strResult = SchemaMask;

			// If the schemamask and objectmask are not "" then append
			// a dot between them
			if (!string.IsNullOrEmpty(SchemaMask) & !string.IsNullOrEmpty(ObjectMask))
				strResult += ".";

			// Appending a null string adds nothing, so a null mask adds no text.
			strResult += ObjectMask;

			return strResult;
		}

		#region IMetaDataFilter Members

		bool IMetaDataFilter.Exclude
		{
			get { return Exclude; }
		}

		string IMetaDataFilter.SchemaMask
		{
			get { return SchemaMask; }
		}

		string IMetaDataFilter.ObjectMask
		{
			get { return ObjectMask; }
		}
		#endregion
	}
}
