using System;
using System.Buffers;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace WelsaLio.Extensions;

public static class GuidsExt
{
    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    public static string ToUrnUuid(this Guid g) => "urn:uuid:" + g.ToString("D");
}
