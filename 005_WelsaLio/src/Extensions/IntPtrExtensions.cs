/*
 * Reinterprets a native pointer as a reference to an unmanaged value, and tests whether a
 * read-only reference is a null reference.
 */
using System.Runtime.CompilerServices;

namespace WelsaLio.Extensions;

public static class IntPtrExtensions
{
    public static unsafe ref T As<T>(this nint ptr)
        where
        T : unmanaged
        => ref Unsafe.AsRef<T>(ptr.ToPointer());

    public static bool IsNullRef<T>(in T reference)
        where T : unmanaged
        => Unsafe.IsNullRef(ref Unsafe.AsRef(reference));
}
