namespace WelsaLio;

/// <summary>
/// Tests an item passed by readonly reference.
/// </summary>
public delegate bool RefPredicate<T>(in T item);

/// <summary>
/// Converts a value; false when it cannot.
/// </summary>
public delegate bool TryConverter<TIn, TOut>(TIn value, out TOut result);
