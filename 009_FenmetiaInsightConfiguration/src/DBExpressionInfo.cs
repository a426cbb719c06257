/*
 * Holds an expression string that XmlSerializer maps to the element's own text content.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	public class DBExpressionInfo
	{
		#region Declarations
		string _Text;
		#endregion

		public DBExpressionInfo()
		{
		}

		[XmlText]
		public string Text
		{
			get { return _Text; }
			set { _Text = value; }
		}
	}
}
