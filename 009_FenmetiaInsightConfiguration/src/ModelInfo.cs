/*
 * Named node that keeps a model definition as a raw XmlElement, so its contents stay as DOM
 * instead of being mapped to classes.
 */
using System.Xml;

namespace Fenmetia.Insight.Configuration
{
	public class ModelInfo : NamedConfigurationNode
	{
		#region Declarations
		XmlElement _ModelDefinition;
		#endregion

		public ModelInfo()
		{
		}

		public System.Xml.XmlElement ModelDefinition
		{
			get { return _ModelDefinition; }
			set { _ModelDefinition = value; }
		}
	}
}
