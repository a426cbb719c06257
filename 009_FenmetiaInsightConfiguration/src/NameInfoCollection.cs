/*
 * Named list type for NameInfo items, adding nothing to List<NameInfo>.
 */
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{
	public class NameInfoCollection : List<NameInfo>
	{
		public NameInfoCollection()
		{

		}

	}
}
