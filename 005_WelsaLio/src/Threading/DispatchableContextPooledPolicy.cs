using Microsoft.Extensions.ObjectPool;

namespace WelsaLio.Threading
{
    /// <summary>
    /// A pooled object policy for a <see cref="DispatchableContextBase" />.
    /// </summary>
    /// <typeparam name="T">
    /// The target type with <see cref="DispatchableContextBase" /> base class.
    /// </typeparam>
    public sealed class DispatchableContextPooledPolicy<T> : IPooledObjectPolicy<T>
        where T : DispatchableContextBase, new()
    {
        public T Create() => new T();

        public bool Return(T obj)
        {
            obj.Cleanup();
            return true;
        }
    }

    /// <summary>
    /// Pool policy for contexts that return a value; every returned object is cleaned and always
    /// kept for reuse.
    /// </summary>
    public sealed class DispatchableContextPooledPolicy<T, TRet> : IPooledObjectPolicy<T>
        where T : DispatchableContextBase<TRet>, new()
    {
        public T Create() => new T();

        public bool Return(T obj)
        {
            // Cleanup runs before the object goes back to the pool, so the next renter never sees
            // the previous state or handler.
            obj.Cleanup();
            return true;
        }
    }
}
