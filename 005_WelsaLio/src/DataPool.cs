/*
 * Rents an array from the shared ArrayPool, exposes exactly the requested length as a span, and
 * returns the array on Dispose. A zero length uses the shared empty array, which is never
 * returned.
 */
using System.Buffers;

namespace WelsaLio;

public readonly ref struct DataPool<T>
{
	private readonly T[] _array;
	private readonly int _minLength;
	private readonly bool _disposeArray;
	private readonly bool _clearOnDispose;
	private readonly Span<T> _span;

	public DataPool(int minimumLength, bool clearAfterUse = false)
	{
		if (minimumLength < 0)
		{
			throw new ArgumentOutOfRangeException(nameof(minimumLength), "minimumLength cannot be negative");
		}

		_minLength = minimumLength;

		if (minimumLength == 0)
		{
			_array = Array.Empty<T>();
			_disposeArray = false;
			_clearOnDispose = false;

			_span = _array;
			return;
		}

		_array = ArrayPool<T>.Shared.Rent(minimumLength);
		_disposeArray = true;
		_clearOnDispose = clearAfterUse;

		_span = _array;
		// Rent may hand back a larger array, for example 128 slots for a request of 100, so the
		// span is cut to 100.
		_span = _span.Slice(0, minimumLength);
	}

	public void Dispose()
	{
		if (_disposeArray)
		{
			ArrayPool<T>.Shared.Return(_array, _clearOnDispose);
		}
	}

	public int Length => _minLength;
	public Span<T> Span => _span;

	/// <summary>
	/// The returned array may be longer than Length.
	/// </summary>
	internal T[] GetInternalArray()
	{
		return _array;
	}
}
