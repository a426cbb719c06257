/*
 * Links a destination name and unique id to the source object it came from. It also carries that
 * object's descriptions, an address, a validity flag and an object type. Every value arrives
 * through the single constructor. Afterwards, both descriptions are read-only and the rest can be
 * reassigned.
 */
namespace Fenmetia.Insight.Configuration
{
	public partial class NameInfo
	{
		#region Declarations
		string _uniqueId;
		string _name;
		string _sourceObjectDescription;
		string _sourceObjectShortDescription;
		string _userDefinedName;
		string _address;
		bool _isValid;
		IXDIFObjectBase _SourceObject;
		XDIFObjectType _ObjectType;
		#endregion

		/// <summary>
		/// Several parameters are adjacent strings, so swapping positional arguments compiles
		/// silently. destinationName is stored as Name, and the short description and user-defined
		/// name come after isValid rather than next to the full description.
		/// </summary>
		public NameInfo(string uniqueId, string destinationName, string sourceObjectDescription, IXDIFObjectBase sourceObject, string address, bool isValid, string sourceObjectShortDescription, string userDefinedName, XDIFObjectType objectType)
		{
			_uniqueId = uniqueId;
			_name = destinationName;
			SourceObject = sourceObject;
			_sourceObjectDescription = sourceObjectDescription;
			_address = address;
			_isValid = isValid;
			_sourceObjectShortDescription = sourceObjectShortDescription;
			_userDefinedName = userDefinedName;
			ObjectType = objectType;
		}

		public string UniqueId
		{
			get { return _uniqueId; }
			set { _uniqueId = value; }
		}

		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		/// <summary>
		/// This property has no setter, so only the constructor can assign it.
		/// </summary>
		public string SourceObjectDescription
		{
			get { return _sourceObjectDescription; }
		}

		/// <summary>
		/// Returns a short description of the source object
		/// </summary>
		public string SourceObjectShortDescription
		{
			get { return _sourceObjectShortDescription; }
		}

		/// <summary>
		/// Gets the user-defined name
		/// </summary>
		public string UserDefinedName
		{
			get { return _userDefinedName; }
			set { _userDefinedName = value; }
		}

		/// <summary>
		/// Gets or sets the source object
		/// </summary>
		public IXDIFObjectBase SourceObject
		{
			get { return _SourceObject; }
			set { _SourceObject = value; }
		}

		public string Address
		{
			get { return _address; }
			set { _address = value; }
		}

		public bool IsValid
		{
			get { return _isValid; }
			set { _isValid = value; }
		}

		public XDIFObjectType ObjectType
		{
			get { return _ObjectType; }
			set { _ObjectType = value; }
		}
	}
}
