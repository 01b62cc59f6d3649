/// <summary>
/// Pool policy for HashSet&lt;T&gt;. Create sizes a new set by the initial capacity, which is 16
/// unless changed. Return keeps a set only when its Count is at most the limit, 1000 by default, so
/// a set of 1000 items is kept and one of 1001 is not. The setters affect only later Create and
/// Return calls.
/// </summary>
internal sealed class HashSetPooledObjectPolicy<T> : Microsoft.Extensions.ObjectPool.PooledObjectPolicy<System.Collections.Generic.HashSet<T>>
{
    private int initialCapacity = 16;

    private int maximumRetainedCapacity = 1000;

    public int GetInitialCapacity()
    {
        return initialCapacity;
    }

    public void SetInitialCapacity(int value)
    {
        initialCapacity = value;
    }

    public int GetMaximumRetainedCapacity()
    {
        return maximumRetainedCapacity;
    }

    public void SetMaximumRetainedCapacity(int value)
    {
        maximumRetainedCapacity = value;
    }

    public override System.Collections.Generic.HashSet<T> Create()
    {
        return new System.Collections.Generic.HashSet<T>(GetInitialCapacity());
    }

    public override bool Return(System.Collections.Generic.HashSet<T> set)
    {
        // Sets holding more than the limit, by default above 1000 items, are dropped rather than
        // kept in the pool.
        if (set.Count > GetMaximumRetainedCapacity())
        {
            return false;
        }

        // The set is emptied before it goes back to the pool, so the next renter sees none of the
        // old items.
        set.Clear();
        return true;
    }
}
