/*
 * Formats TimeSpan values as clock-style strings and rounds them down to whole seconds, minutes or
 * hours by removing the tick remainder.
 */
using System;
using System.Runtime.CompilerServices;

namespace WelsaLio.Extensions;

public static class TimeSpanExtensions
{
    /// <summary>
    /// From one day up, the hh field would drop the days, so total hours are written instead: 1 day
    /// 2:03:04.5 gives 26:03:04.500.
    /// </summary>
    public static string ToTimeMsString(this TimeSpan ts)
    {
        if (ts.Days > 0)
        {
            return ((int)ts.TotalHours) + ts.ToString(@"\:mm\:ss\.fff");
        }

        return ts.ToString(@"hh\:mm\:ss\.fff");
    }

    public static string ToTimeSecString(this TimeSpan ts)
    {
        if (ts.Days > 0)
        {
            return ((int)ts.TotalHours) + ts.ToString(@"\:mm\:ss");
        }

        return ts.ToString(@"hh\:mm\:ss");
    }
    
    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    private static TimeSpan Truncate(TimeSpan ts, long t)
    {
        return ts.Subtract(TimeSpan.FromTicks(ts.Ticks % t));
    }

    public static TimeSpan TruncateToSeconds(this TimeSpan ts)
    {
        var tres = TimeSpan.FromSeconds(1);
        var res = Truncate(ts, tres.Ticks);
        return res;
    }

    public static TimeSpan TruncateToMinutes(this TimeSpan ts)
    {
        var tres = TimeSpan.FromMinutes(1);
        var res = Truncate(ts, tres.Ticks);
        return res;
    }
    
    public static TimeSpan TruncateToHours(this TimeSpan ts)
    {
        var tres = TimeSpan.FromHours(1);
        var res = Truncate(ts, tres.Ticks);
        return res;
    }
}
