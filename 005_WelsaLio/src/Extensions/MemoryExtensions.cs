/*
 * Adds Memory<T> shortcuts that forward to their Span counterparts for rounding, element-wise
 * equality and prefix tests, so Memory values can be used without taking .Span at each call site.
 */
using System;
using System.Runtime.CompilerServices;
using CommunityToolkit.HighPerformance;

namespace WelsaLio.Extensions;

public static class MemoryExtensions
{
    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    public static void RoundUp<T>(this Memory<T> data, int written)
        => data.Span.RoundUp(written);

    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    public static bool SequenceEqual<T>(this Memory<T> a, Memory<T> b)
        where T : IEquatable<T>
        => a.SequenceEqual((ReadOnlySpan<T>)b.Span);

    [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
    public static bool SequenceEqual<T>(this Memory<T> a, ReadOnlySpan<T> b)
        where T : IEquatable<T>
        => a.Span.SequenceEqual(b);

    /// <summary>
    ///     Determine whether the source sequence starts with the reference sequence.
    /// </summary>
    public static bool SequenceStartsWith<T>
        (this Memory<T> source, Memory<T> refSequence)
        where T : IEquatable<T>
        => source.Span.SequenceStartsWith(refSequence.Span);

    public static bool SequenceStartsWith<T>
        (this Memory<T> source, ReadOnlySpan<T> refSequence)
        where T : IEquatable<T>
        => source.Span.SequenceStartsWith(refSequence);
}
