/*
 * Parses decimal handle text into a pointer-sized integer, choosing 32- or 64-bit parsing from the
 * process pointer size and accepting both unsigned and signed forms.
 */
using System;
using WelsaLio.WinApi.Constants;

namespace WelsaLio.WinApi;

public static class Handle
{
    public static bool TryParse(string handleText, out nint handle)
    {
        if (IntPtr.Size == 4)
        {
            // Assuming an x86 style 32-bit handle.
            if (UInt32.TryParse(handleText, out uint unsignedHandle))
            {
                // Unsigned values above int.MaxValue wrap in the unchecked cast, so "4294967295"
                // becomes -1, the same as parsing "-1".
                handle = new IntPtr((int)unsignedHandle);
                return true;
            }
            if (Int32.TryParse(handleText, out int signedHandle))
            {
                handle = (IntPtr)signedHandle;
                return true;
            }
            handle = IntPtr.Zero;
            return false;
        }
        // Assuming an x64 style 64-bit handle.
        if (UInt64.TryParse(handleText, out ulong unsignedLongHandle))
        {
            handle = new IntPtr((long)unsignedLongHandle);
            return true;
        }
        if (Int64.TryParse(handleText, out long signedLongHandle))
        {
            handle = (IntPtr)signedLongHandle;
            return true;
        }
        // On failure the out value is zero.
        handle = IntPtr.Zero;
        return false;
    }
}
