/*
 * Keeps one shared dictionary pool for each key and value type pair. The pool is created once from
 * the common provider with OverflowDictionaryPooledObjectPolicy, whose rules decide which returned
 * dictionaries are kept.
 */
using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Pooling;

public static class DictionaryPool<TKey, TValue>
{
    private static readonly ObjectPool<Dictionary<TKey, TValue>> dictionaryPool;

    static DictionaryPool()
    {
        var pooledObjectPolicy = new OverflowDictionaryPooledObjectPolicy<TKey, TValue>();
        dictionaryPool = Pools.ObjectPoolProvider.Create(pooledObjectPolicy);
    }

    public static Dictionary<TKey, TValue> Get() => Pool.Get();
    public static void Return(Dictionary<TKey, TValue> obj) => Pool.Return(obj);

    private static ObjectPool<Dictionary<TKey, TValue>> Pool => dictionaryPool;
}
