/*
 * Wraps a subclass's GetObject in a delegate that callers run on demand, storing any thrown
 * exception in a static error field before rethrowing it, and carries an Owner and a string key
 * for those callers.
 */
using Microsoft.Extensions.ObjectPool;
using System;
using System.Buffers;

abstract class LazyValue<T>:IDisposable
{
    private bool _disposed;
    private readonly Func<T> _poolGet;
    private readonly Owner _pool;
    private readonly string _s;
    protected abstract T GetObject();

    public LazyValue(Owner pool,string _s)
    {
        // Building the delegate does not call GetObject, so constructing this object never creates
        // a T. The bare throw keeps the original stack trace after the exception is stored.
        _poolGet = () =>
        { 
            try
            {
                return GetObject();
            }
            catch (Exception ex)
            {
                WelsaLio._Error.modError._Exception = ex;
                throw;
            }
        };
        _pool = pool;
        this._s = _s;
    }

    public Func<T> PoolGet()
    => _poolGet;

    public Owner Pool() => _pool;
    public string ArrayPoolKey() => _s;

    protected virtual void Dispose(bool disposing)
    {
        // The flag makes repeat Dispose calls do nothing.
        if (!_disposed)
            _disposed=true;            
    }
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
