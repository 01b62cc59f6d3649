/*
 * String equality under a culture's comparison rules, where strings count as equal when Compare
 * returns zero.
 */
namespace WelsaLio.Extensions;

using System.Globalization;

public static class CultureExtensions
{
    public static bool Equals(this CultureInfo info, string? x, string? y)
    {
        return Equals(info.CompareInfo, x, y);
    }

    public static bool Equals(this CompareInfo info, string? x, string? y)
    {
        return info.Compare(x, y) == 0;
    }
}
