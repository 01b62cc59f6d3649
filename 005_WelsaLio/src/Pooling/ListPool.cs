/*
 * Keeps one shared list pool per element type, using a default ListPooledObjectPolicy.
 */
using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public static class ListPool<T>
{
    private static readonly ObjectPool<List<T>> listPool;

    static ListPool()
    {
        var pooledObjectPolicy = new ListPooledObjectPolicy<T>();
        listPool = Pools.ObjectPoolProvider.Create(pooledObjectPolicy);
    }

    /// <summary>
    /// Get returns a cleared pooled list or a new one with capacity 16; Return drops lists whose
    /// capacity is above 1000.
    /// </summary>
    public static List<T> Get() => Pool.Get();
    public static void Return(List<T> obj) => Pool.Return(obj);

    private static ObjectPool<List<T>> Pool => listPool;
}
