/*
 * Policy that creates lists at a preset capacity and decides on Return whether a list may be
 * reused.
 */
using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public sealed class ListPooledObjectPolicy<T> : PooledObjectPolicy<List<T>>
{
    private int initialCapacity         = 16;
    private int maximumRetainedCapacity = 1000;

    public int InitialCapacity
    {
        get => initialCapacity;
        set => initialCapacity = value;
    }

    public int MaximumRetainedCapacity
    {
        get => maximumRetainedCapacity;
        set => maximumRetainedCapacity = value;
    }

    public override List<T> Create() { return new List<T>(InitialCapacity); }

    public override bool Return(List<T> list)
    {
        // Capacity is checked rather than Count, because a cleared list keeps its buffer; with the
        // default limit, a list grown to capacity 1024 is dropped.
        if (list.Capacity > MaximumRetainedCapacity)
        {
            // Too big. Discard this one.
            return false;
        }

        // Clearing keeps the buffer, so the next Get receives an empty but pre-sized list.
        list.Clear();
        return true;
    }
}
