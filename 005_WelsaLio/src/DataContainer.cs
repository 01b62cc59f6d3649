namespace WelsaLio;

/// <summary>
///    A data container used by async API to represent a result of some work, either actual data or an error.
/// </summary>
public readonly struct DataContainer<T>
{
	private readonly bool   _isError;
	private readonly T?     _data;
	private readonly Exception? _error;

	/// <summary>
	/// The data is taken by in-reference and copied into the field.
	/// </summary>
	private DataContainer(in T data)
	{
		_isError = false;
		_data    = data;
		_error   = default;
	}

	private DataContainer(Exception ex)
	{
		_isError = true;
		_data    = default;
		_error   = ex;
	}

	public bool IsError() => _isError;

	public Exception Error
	{
		get
		{
			// Reading Error on a successful result throws instead of returning null.
			if (!IsError())
			{
				throw new InvalidOperationException();
			}

			return _error!;
		}
	}

	/// <summary>
	/// These implicit conversions let async code return either a T or an Exception directly.
	/// </summary>
	public static implicit operator DataContainer<T>(in T data) => new(in data);
	public static  implicit operator DataContainer<T>(Exception ex)  => new(ex);
}
