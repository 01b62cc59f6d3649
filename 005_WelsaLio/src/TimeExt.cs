/*
 * Formats as year-month-day followed by 24-hour time, using the invariant culture so the output
 * does not vary with locale.
 */
using System;
using System.Runtime.CompilerServices;

namespace WelsaLio
{
    public static class TimeExt
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static string ToYMDHMS(this DateTime dt)
        {
            return dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
