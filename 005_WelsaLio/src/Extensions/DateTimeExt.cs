/*
 * DateTime formatting and truncation helpers that use the invariant culture. Format writes into a
 * pooled char buffer that the caller receives and must dispose, while the ToXxx helpers return
 * ordinary strings.
 */
namespace WelsaLio.Extensions;

using System.Globalization;
using System.Runtime.CompilerServices;

public static class DateTimeExt
{
    /// <summary>
    /// The colons are escaped so they are written as literal characters, with the offset after the
    /// seconds, as in 2018-06-25T23:47:41+08:00.
    /// </summary>
    public static DataPool<char> FormatISO8601(this DateTime dt, out int written) =>
         dt.Format("yyyy-MM-ddTHH\\:mm\\:sszzz", out written);

    /// <summary>
    /// Only the first written characters of the returned pool's span hold the text, and the pool is
    /// the caller's to dispose; a result longer than 1024 characters makes TryFormat fail, which
    /// ends in a FormatException.
    /// </summary>
    public static DataPool<char> Format(this DateTime dt, string format, out int written)
    {
        var pool = new DataPool<char>(1024);
        var span = pool.Span;
        var ok = dt.TryFormat(span, out written, format, CultureInfo.InvariantCulture);
        if (!ok || written <= 0)
        {
            // The caller never receives the pool on failure, so it is disposed here before
            // throwing.
            pool.Dispose();
            throw new FormatException();
        }

        return pool;
    }

    #region Helper methods

    /// <summary>
    /// yyyy-MM-dd HH:mm:ss
    /// </summary>
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    public static string ToYMDHMS(this DateTime dt) => dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);

    /// <summary>
    /// HH:mm:ss dd/MM/yyyy
    /// </summary>
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    public static string ToHMSDMY(this DateTime dt) => dt.ToString("HH:mm:ss dd/MM/yyyy", CultureInfo.InvariantCulture);

    /// <summary>
    /// 2018-06-25T23:47:41+08:00
    /// </summary>
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    public static string ToISO8601(this DateTime dt) => dt.ToString("yyyy-MM-ddTHH\\:mm\\:sszzz", CultureInfo.InvariantCulture);

    public static DateTime TruncateToSeconds(this DateTime dt)
    {
        // Subtracts the sub-second remainder of the ticks: 12:34:56.789 loses 0.789 s and becomes
        // 12:34:56.000, and AddTicks keeps the Kind.
        return dt.AddTicks(-1 * (dt.Ticks % TimeSpan.TicksPerSecond));
    }

    public static DateTime TruncateToMinutes(this DateTime dt)
    {
        // Same method at minute granularity: 12:34:56.789 becomes 12:34:00.
        DateTime newTime = dt.AddTicks(-1 * (dt.Ticks % TimeSpan.TicksPerMinute));
        return newTime;
    }

    public static DateTime TruncateToHours(this DateTime dt)
    {
        DateTime newTime = dt.AddTicks(-1 * (dt.Ticks % TimeSpan.TicksPerHour));
        return newTime;
    }
    #endregion
}
