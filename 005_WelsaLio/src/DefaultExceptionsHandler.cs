/*
 * Stores one bool-returning handler for each of three exception types, fixed at construction in
 * readonly fields.
 */
namespace WelsaLio;

public sealed class DefaultExceptionsHandler<TException1, TException2, TException3>
	where TException1 : Exception
	where TException2 : Exception
	where TException3 : Exception
{
	private readonly Func<TException1, bool> _handler1;
	private readonly Func<TException2, bool> _handler2;
	private readonly Func<TException3, bool> _handler3;

	/// <summary>
	/// Each handler is stored exactly as passed, null included.
	/// </summary>
	public DefaultExceptionsHandler(Func<TException1, bool> handler1, Func<TException2, bool> handler2, Func<TException3, bool> handler3)
	{
		_handler1 = handler1;
		_handler2 = handler2;
		_handler3 = handler3;
	}
}
