/*
 * One row of named data items, serialized as a DataItems element that wraps one DataItem element
 * per entry.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
	public class DataRowInfo
	{
		private DataItemInfo[] _DataItems;

		[XmlArray("DataItems")]
		[XmlArrayItem("DataItem")]
		public DataItemInfo[] DataItems
		{
			get
			{
				return _DataItems;
			}
			set
			{
				_DataItems = value;
			}
		}
	}
}
