/*
 * Debug-only struct size assertions: calls are compiled away unless DEBUG is defined, and their
 * bodies perform no check.
 */
using System.Diagnostics;

namespace WelsaLio.Debugging;

public static class Assertions
{
	[Conditional("DEBUG")]
	public static void AssertUnmanagedStructSize<T>(int expectedSize, bool excludeMarshal = false) where T : unmanaged
	{
	}

	[Conditional("DEBUG")]
	public static void AssertMarshalStructSize<T>(int expectedSize) where T : struct
	{
	}
}
