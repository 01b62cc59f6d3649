using System;

namespace WelsaLio
{
    /// <summary>
    /// This scope contains a cached version of current time,
    /// refreshed only when Environment.TickCount changes.
    /// For any other perpouse DateTime.Now or DateTimeOffset.Now must be used. 
    /// </summary>
    public static class CachedCurrentTime
    {
        private static DateTime _cachedTime = DateTime.MinValue;
        private static int _cachedTicks = -1;
        
        /// <summary>
        /// Retrieve memoized current time, shared between threads.
        /// </summary>
        public static DateTime Now
        {
            get
            {
                var tickCount = Environment.TickCount;
                // TickCount counts milliseconds, so reads within one tick return the same time and
                // the value never advances more finely than TickCount's resolution.
                if (tickCount == _cachedTicks)
                {
                    return _cachedTime;
                }
                var result = DateTime.Now;
                _cachedTicks = tickCount;
                _cachedTime = result;
                return result;
            }
        }


    }
}
