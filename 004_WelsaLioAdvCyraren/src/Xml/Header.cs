/*
 * Header section of a Cyraren XML document; Parse loads the header subtree into an XElement and
 * reads the area fields from its direct children.
 */
using System.Xml;
using System.Xml.Linq;
using WelsaLio.Extensions;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct Header
	{
		public HeaderArea Area { get; private set; }

		internal static Header Parse(XmlReader headerReader)
		{
			var header = XElement.Load(headerReader);
			var area = HeaderArea.Parse(header);
			return new Header()
			{
				Area = area
			};
		}
	}
}
