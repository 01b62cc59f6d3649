/*
 * Restart stores the given item and restarts a stopwatch, so the elapsed time reported afterwards
 * counts from the most recent Restart call.
 */
using System;
using System.Diagnostics;

internal sealed class EmissionSchedulingMut<TItem>
{
    private TItem _itemInMemoryOnly;
    private readonly Stopwatch _stopwatch = new Stopwatch();

    public EmissionSchedulingMut()
    {
    }

    public void Restart(in TItem item)
    {
        _itemInMemoryOnly = item;
        _stopwatch.Restart();
    }

    public TimeSpan GetElapsedTimeSinceLastWrite()
    {
        return _stopwatch.Elapsed;
    }
}
