/*
 * Wraps a single value as a one-element sequence, and turns a bare enumerator into a lazily read
 * sequence.
 */
using System.Collections.Generic;

namespace WelsaLio.Extensions;

public static class EnumerableExtensions
{
    public static IEnumerable<T> Yield<T>(this T item)
    {
        yield return item;
    }

    /// <summary>
    /// Reads from wherever the enumerator currently stands; it is neither reset nor disposed here.
    /// </summary>
    public static IEnumerable<T> ToEnumerable<T>(this IEnumerator<T> enumerator)
    {
        while (enumerator.MoveNext()) yield return enumerator.Current;
    }
}
