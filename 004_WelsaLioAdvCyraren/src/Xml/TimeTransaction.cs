/*
 * Transaction of a time entry: its id and its price, read through ReadFloat and stored as a float.
 */
using System.Xml.Linq;
using WelsaLio.Extensions;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct TimeTransaction
	{
		public long Id { get; private set; }
		public float Price { get; private set; }

		internal static TimeTransaction Parse(XElement parent)
		{
			var trId = parent.ReadLong("transaction_id");
			var price = parent.ReadFloat("price");
			return new TimeTransaction() {Id = trId, Price = price};
		}
	}
}
