/*
 * Keeps one pool per class type T, built once from the shared provider with its default policy.
 */
using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public static class GenericPool<T> where T : class, new()
{
    private static readonly ObjectPool<T> pool;

    static GenericPool() { pool = Pools.ObjectPoolProvider.Create<T>(); }
    public static ObjectPool<T> Pool => pool;
}
