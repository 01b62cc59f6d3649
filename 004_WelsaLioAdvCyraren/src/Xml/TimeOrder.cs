/*
 * Order of a time entry: its id and the sell_length value, stored unconverted in SellLengthMs.
 */
using System.Xml.Linq;
using WelsaLio.Extensions;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct TimeOrder
	{
		public long Id { get; private set; }
		public long SellLengthMs { get; private set; }

		internal static TimeOrder Parse(XElement parent)
		{			
			var orderId = parent.ReadLong("order_id");
			var sellLength = parent.ReadLong("sell_length");
			return new TimeOrder() {Id = orderId, SellLengthMs = sellLength};
		}
	}
}
