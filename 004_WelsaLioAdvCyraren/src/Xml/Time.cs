/*
 * One time element of the payload, built from the date, ids and nested material, category, order,
 * customer and transaction, all read from that element's direct children. A parse error in any
 * part propagates out of CyrarenXmlParser.Parse and stops the whole document.
 */
using System;
using System.Xml;
using System.Xml.Linq;
using WelsaLio.Extensions;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct Time
	{
		public long Id { get; private set; }
		public DateTime EventDate { get; private set; }
		public TimeMaterial Material { get; private set; }
		public TimeCategory Category { get; private set; }
		public TimeOrder Order { get; private set; }
		public TimeCustomer Customer { get; private set; }
		public TimeTransaction Transaction { get; private set; }
		public TimeSpan EventTime { get; private set; }

		internal static Time Parse(XmlReader timeReader)
		{
			var xml = XElement.Load(timeReader);
			// date_event is read with the "yyyyMMdd" format, and .Date drops any time-of-day part.
			var eventDate = xml.ReadDateTime("date_event", "yyyyMMdd").Date;
			var material = TimeMaterial.Parse(xml);
			var ctg = TimeCategory.Parse(xml);
			var order = TimeOrder.Parse(xml);
			var customer = TimeCustomer.Parse(xml);
			var transaction = TimeTransaction.Parse(xml);
			var timeId = xml.ReadLong("time_id");
			// time_ms is in milliseconds and becomes EventTime; for example, 90000 gives 1 minute
			// 30 seconds.
			var timeMs = xml.ReadLong("time_ms");

			return new Time {
				Id = timeId,
				EventDate= eventDate,
				Material = material,
				Category = ctg,
				Order = order,
				Customer = customer,
				Transaction = transaction,
				EventTime = TimeSpan.FromMilliseconds(timeMs)
			};
		}
	}
}
