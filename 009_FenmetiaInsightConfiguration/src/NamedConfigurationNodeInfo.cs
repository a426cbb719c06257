/*
 * Lets a named node be written in XML as plain element text: NameText reads and writes the
 * inherited Name.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	public class NamedConfigurationNodeInfo : NamedConfigurationNode
	{
		[XmlText]
		public string NameText
		{
			get
			{
				return Name;
			}
			set
			{
				Name = value;
			}
		}
	}
}
