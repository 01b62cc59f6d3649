/*
 * Encodes a TimeSpan's hours and minutes as an HHMM integer; for example, 13:05 gives 1305.
 */
using System;

namespace WelsaLio.Adv.Extensions
{
	public static class TimeSpanExtensions
	{
		public static int ToIntegerHoursMinutes(this TimeSpan t)
		{
			return t.Hours * 100 + t.Minutes;
		}
	}
}
