/*
 * Wraps an array rented from the shared ArrayPool, shows the caller exactly the requested length
 * as Memory, and gives the array back on Dispose.
 */
using System.Buffers;

namespace WelsaLio;

[Obsolete("This require a memory allocation")]
public sealed class MemoryDataPool<T> : IDisposable
{
    private readonly T[] _buffer;
    private readonly int _length;
    private readonly bool _sharedArrayPool;
    private readonly bool _clearAfterUse;
    private readonly Memory<T> _memory;
    
    public int Length => _length;
    public Memory<T> Memory => _memory;
    public T[] Array => _buffer;
    
    public MemoryDataPool(int minimumLength, bool clearAfterUse = false)
    {
        if (minimumLength < 0)
        {
            throw new ArgumentOutOfRangeException(nameof(minimumLength), "Minimum length must be positive");
        } 
        
        _length = minimumLength;
        // A zero length uses the shared empty array, which is not rented, so Dispose never returns
        // it.
        if (minimumLength == 0)
        {
            _buffer = System.Array.Empty<T>();
            _sharedArrayPool = false;
            _clearAfterUse = false;
            _memory = _buffer;
            return;
        }
        
        // Rent may hand back a longer array, for example 128 elements when 100 are asked for, so
        // Array can be longer than Length while Memory is cut to Length.
        _buffer = ArrayPool<T>.Shared.Rent(minimumLength);
        _sharedArrayPool = true;
        _clearAfterUse = clearAfterUse;
        _memory = _buffer;
        _memory = _memory[..minimumLength];
    }

    public void Dispose()
    {
        if (_sharedArrayPool)
        {
            // When _clearAfterUse is set, the pool clears the array before it is reused.
            ArrayPool<T>.Shared.Return(_buffer, _clearAfterUse);
        }
    }
}
