/*
 * Caches DateTime.Now and its time-of-day text, refreshing both only when Environment.TickCount
 * changes. Calls within the same tick reuse one value.
 */
using System;

namespace WelsaLio.Logging
{
    internal static class CurrentTime
    {
        /// <summary>
        /// Starts at -1 so the first read normally refreshes the cache.
        /// </summary>
        private static int _lastTicks = -1;
        private static DateTime _lastDateTime = DateTime.MinValue;
        public static DateTime Now
        {
            get
            {
                int curTicks = Environment.TickCount;
                if (curTicks == _lastTicks)
                {
                    return _lastDateTime;
                }
                else
                {
                    var curDate = DateTime.Now;
                    _lastTicks = curTicks;
                    _lastDateTime = curDate;
                    // This text is updated only here, so it matches the value from the most recent
                    // refresh.
                    CachedTimeString = _lastDateTime.ToString("HH:mm:ss.fff");
                    return curDate;
                }
            }
        }
        public static string CachedTimeString { get; private set; } = "";
    }
}
