/*
 * A Dispose that does nothing, with one shared instance for cases where an IDisposable is required
 * but nothing needs releasing.
 */
namespace WelsaLio;

public sealed class EmptyDisposable : IDisposable
{
    public EmptyDisposable()
    {
    }
    private static readonly EmptyDisposable SharedInstance = new EmptyDisposable();
    public void Dispose()
    {
    }

    public static EmptyDisposable Instance => SharedInstance;
}
