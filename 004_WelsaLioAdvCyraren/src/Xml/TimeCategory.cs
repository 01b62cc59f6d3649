/*
 * Category of a time entry, read from the time element's children. The id comes from ReadLong, and
 * a missing name or external code becomes an empty string.
 */
using System.Xml.Linq;
using WelsaLio.Extensions;
#nullable enable

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct TimeCategory
	{
		public long Id { get; private set; }
		public string Name { get; private set; }
		public string ExtCode { get; private set; }

		internal static TimeCategory Parse(XElement parent)
		{
			var id = parent.ReadLong("category_id");
			var name = parent.Element("category_name")?.Value ?? "";
			var extcode = parent.Element("category_extcode")?.Value ?? "";
			return new TimeCategory() {Id = id, Name = name, ExtCode = extcode};
		}
	}
}
