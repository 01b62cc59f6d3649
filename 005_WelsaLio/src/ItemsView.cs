/*
 * Gives counted, by-reference access to struct items, read either from an array or through a
 * supplied getter, with an optional callback run on dispose.
 */
using System;

namespace WelsaLio;

public readonly struct ItemsView<T> : IDisposable
    where T : struct
{
    private readonly T[] _array;
    private readonly int _count;
    private readonly GetItemRefDelegate<T>? _getItem;
    private readonly Action? _onDispose;

    public ItemsView(T[] array, int count)
    {
        _array = array;
        _count = count;
        _getItem = null;
        _onDispose = null;
    }

    public ItemsView(int count, GetItemRefDelegate<T> getItem, Action onDispose)
    {
        _array = null!;
        _count = count;
        _getItem = getItem;
        _onDispose = onDispose;
    }

    public ref T this[int index] => ref _getItem is null
        ? ref _array[index]
        : ref _getItem(index);

    public int Count => _count;

    /// <summary>
    /// Views built from an array have no callback, so disposing them does nothing.
    /// </summary>
    public void Dispose() => _onDispose?.Invoke();
}
