/*
 * Debug-only check that a guarded section is entered by one caller at a time. The count must be 1
 * after entering and 0 after leaving, otherwise the debugger breaks.
 */
using System.Diagnostics;

namespace WelsaLio.Debugging;

public sealed class SingleThreadAssert
{
	private int _insideScopeCount;

	[Conditional("DEBUG")]
	public void BeginScope()
	{
		// Interlocked keeps the count exact under races: a second concurrent or nested entrant
		// sees 2.
		if (Interlocked.Increment(ref _insideScopeCount) != 1)
		{
			Debugger.Break();
		}
	}

	[Conditional("DEBUG")]
	public void EndScope()
	{
		if (Interlocked.Decrement(ref _insideScopeCount) != 0)
		{
			Debugger.Break();
		}
	}
}

public readonly ref struct SingleThreadAssertScope
{
	private readonly SingleThreadAssert _threadAssert;

	public SingleThreadAssertScope(SingleThreadAssert threadAssert)
	{
		_threadAssert = threadAssert;
	}

	public void Dispose()
	{
	}
}
