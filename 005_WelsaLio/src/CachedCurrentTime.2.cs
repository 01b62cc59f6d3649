/*
 * Returns a DateTime.Now value that is reused while Environment.TickCount, a millisecond counter,
 * stays the same, so repeated calls within one tick skip reading the clock.
 */
namespace WelsaLio
{
    using System;

    public static class CachedCurrentTime
    {
        public static DateTime Now
        {
            get
            {
                var tickCount = Environment.TickCount;
                if(tickCount == lastTickCount)
                {
                    return lastNow;
                }
                
                var now = DateTime.Now;
                lastTickCount = tickCount;
                lastNow = now;
                return now;
            }
        }

        private static int lastTickCount = -1;
        private static DateTime lastNow = DateTime.MinValue;
    }
}
