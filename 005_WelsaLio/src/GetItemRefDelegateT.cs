namespace WelsaLio;

/// <summary>
///     Delegate to return a reference to the item at <paramref name="index" /> within an
///     array, Span, listing, etc.
/// </summary>
/// <typeparam name="T">The concrete type returned to the caller.</typeparam>
public delegate ref T GetItemRefDelegate<T>(int index) where T : struct;
