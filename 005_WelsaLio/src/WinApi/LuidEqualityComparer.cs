/*
 * Compares locally unique identifiers by their low and high parts, with one shared instance for
 * use as a collection comparer.
 */
using NtApiDotNet;
using System.Collections.Generic;

namespace WelsaLio.WinApi;

public sealed class LuidEqualityComparer : IEqualityComparer<Luid>
{
    private static readonly LuidEqualityComparer instance = new();
    public static LuidEqualityComparer Instance => instance;
    public bool Equals(Luid x, Luid y) => x.LowPart == y.LowPart && x.HighPart == y.HighPart;
    public int GetHashCode(Luid obj) => obj.GetHashCode();
}
