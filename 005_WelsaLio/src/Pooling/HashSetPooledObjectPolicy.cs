using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public sealed class HashSetPooledObjectPolicy<T> : PooledObjectPolicy<HashSet<T>>
{
    public override HashSet<T> Create() { return new HashSet<T>(16); }

    public override bool Return(HashSet<T> set)
    {
        // Sets holding more than 1000 items are dropped rather than kept in the pool.
        if (set.Count > 1000)
        {
            return false;
        }

        set.Clear();
        return true;
    }
}
