/*
 * Holds one named data entry whose Value is read and written as an XML attribute.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	public class DataItemInfo : NamedConfigurationNode
	{
		private string _Value;

		[XmlAttribute]
		public string Value
		{
			get
			{
				return _Value;
			}
			set
			{
				_Value = value;
			}
		}
	}
}
