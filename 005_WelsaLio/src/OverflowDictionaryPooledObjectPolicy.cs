/*
 * Pool policy for dictionaries. New ones start at InitialCapacity (16 by default), and returned
 * ones are cleared and kept unless they hold too many entries.
 */
using System.Collections.Generic;
using Microsoft.Extensions.ObjectPool;

internal sealed class OverflowDictionaryPooledObjectPolicy<TKey, TValue> : PooledObjectPolicy<Dictionary<TKey, TValue>>
{
    private int _initialCapacity = 16;
    private int _maximumRetainedCapacity = 1000;

    public OverflowDictionaryPooledObjectPolicy()
    {
    }

    public int InitialCapacity
    {
        get => _initialCapacity;
        set => _initialCapacity = value;
    }

    public int MaximumRetainedCapacity
    {
        get => _maximumRetainedCapacity;
        set => _maximumRetainedCapacity = value;
    }

    public override Dictionary<TKey, TValue> Create()
    {
        return new Dictionary<TKey, TValue>(InitialCapacity);
    }

    public override bool Return(Dictionary<TKey, TValue> obj)
    {
        // The test is on the entry count before clearing. With the default limit, a dictionary
        // with 1000 entries is kept and one with 1001 is dropped.
        if (obj.Count > MaximumRetainedCapacity)
        {
            return false;
        }

        obj.Clear();
        return true;
    }
}
