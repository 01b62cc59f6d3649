/*
 * Returns preallocated boxed objects for common bool, byte, short and int values, and boxes every
 * other value fresh.
 */
using System.Runtime.CompilerServices;

namespace WelsaLio;

#pragma warning disable CA1845
public static class NativeBoxedCache
{
    /// <summary>
    /// Because these instances are handed out again and again, callers get reference-equal objects
    /// for these values and no allocation happens.
    /// </summary>
    private static readonly object BoxedTrue = true;
    private static readonly object BoxedFalse = false;
    private static readonly object BoxedByte0 = (byte)0;
    private static readonly object BoxedBytema1 = (byte)255;
    private static readonly object BoxedShort0 = (short)0;
    private static readonly object BoxedInt0 = 0;
    private static readonly object BoxedLong0 = 0L;

    public static object Box(bool value)
    {
        return value ? BoxedTrue : BoxedFalse;
    }

    public static object Box(byte value)
    {
        // For byte only 0 and 255 are cached, so Box((byte)7) allocates a new box on every call.
        return value switch
        {
            0 => BoxedByte0,
            255 => BoxedBytema1,
            _ => (object)value
        };
    }

    public static object Box(short value)
    {
        return value switch
        {
            0 => BoxedShort0,
            _ => (object)value
        };
    }

    public static object Box(int value)
    {
        return value switch
        {
            0 => BoxedInt0,
            _ => (object)value
        };
    }
}
