/*
 * Keeps one shared HashSet pool per element type. It is built once from the common provider, and
 * HashSetPooledObjectPolicy decides creation and what Return keeps.
 */
using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public static class HashSetPool<T>
{
    private static readonly ObjectPool<HashSet<T>> hashSetPool;

    static HashSetPool()
    {
        var pooledObjectPolicy = new HashSetPooledObjectPolicy<T>();
        hashSetPool = Pools.ObjectPoolProvider.Create(pooledObjectPolicy);
    }

    public static HashSet<T> Get() => Pool.Get();
    public static void Return(HashSet<T> obj) => Pool.Return(obj);

    private static ObjectPool<HashSet<T>> Pool => hashSetPool;
}
