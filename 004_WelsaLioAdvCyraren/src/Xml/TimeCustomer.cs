/*
 * Customer name of a time entry, or an empty string when customer_name is absent.
 */
using System.Xml.Linq;
#nullable enable

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct TimeCustomer
	{
		public string Name { get; private set; }

		internal static TimeCustomer Parse(XElement parent)
		{
			var name = parent.Element("customer_name")?.Value ?? "";
			return new TimeCustomer() {Name = name,};
		}
	}
}
