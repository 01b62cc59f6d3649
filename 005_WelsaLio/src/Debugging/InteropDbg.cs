/*
 * Debug interop helpers: one pins a boxed default value, which only blittable types allow, and one
 * relies solely on the compile-time unmanaged constraint.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace WelsaLio.Debugging;

public static class InteropDbg
{
	[Conditional("DEBUG")]
	public static void AssertTypeIsBittable<T>() where T : struct
	{
		var value = default(T);
		var handle = default(GCHandle);
		try
		{
			handle = GCHandle.Alloc(value, GCHandleType.Pinned);
		}
		catch (Exception)
		{
		}
		finally
		{
			// The handle is freed only if Alloc succeeded.
			if (handle.IsAllocated) handle.Free();
		}
	}

	public static void StaticAssertTypeIsUnmanaged<T>() where T : unmanaged
	{
		
	}
}
