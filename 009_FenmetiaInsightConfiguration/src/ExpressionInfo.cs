/*
 * Carries expression text stored as the XML element's inner text, and exposes it read-only through
 * IExpressionBase, whose explicit Text getter returns the public property.
 */
using System.Xml.Serialization;
using Fenmetia.Insight.Interfaces.Excel;

namespace Fenmetia.Insight.Configuration
{
	public class ExpressionInfo : ConfigurationNode, IExpressionBase
	{
		private string _Text;

		/// <summary>
		/// The expression text.
		/// </summary>
		[XmlText]
		public string Text
		{
			get
			{
				return _Text;
			}
			set
			{
				_Text = value;
			}
		}

		string IExpressionBase.Text
		{
			get
			{
				return Text;
			}
		}
	}
}
