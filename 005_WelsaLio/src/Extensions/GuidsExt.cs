using System;
using System.Buffers;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace WelsaLio.Extensions;

public static class GuidsExt
{
    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    public static string ToUrnUuid(this Guid g) => "urn:uuid:" + g.ToString("D");

    /// <summary>
    /// The number of characters a guid takes in the given standard format: N 32, D 36, B and P 38,
    /// X 68.
    /// </summary>
    internal static (int Length, char Format) GetFormatLength(string format)
    {
        char f = char.ToUpperInvariant(format[0]);
        return (f switch { 'N' => 32, 'B' or 'P' => 38, 'X' => 68, _ => 36 }, f);
    }
}
