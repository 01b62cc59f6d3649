/*
 * Read-only view of a count of unmanaged items, backed either by an array or by a per-item ref
 * delegate with a dispose callback. Dispose runs that callback only for the delegate form; for the
 * array form it does nothing.
 */
namespace WelsaLio;

public readonly struct ReadOnlyItemsView<T> : IDisposable
    where T : unmanaged
{
    private readonly T[]         array;
    private readonly int         count;
    private readonly Action      onDispose;
    private readonly GetItemRefDelegate<T> getItem;

    public ReadOnlyItemsView(
        T[] array,
        int count
    )
    {
        this.array     = array;
        this.count     = count;
        this.getItem   = null;
        this.onDispose = null;
    }

    public ReadOnlyItemsView(
        int count,
        GetItemRefDelegate<T> getItem,
        Action onDispose
    )
    {
        this.array        = null;
        this.count     = count;
        this.getItem = getItem;
        this.onDispose    = onDispose;
    }

    public int Count => count;

    public void Dispose() { onDispose?.Invoke(); }
}
