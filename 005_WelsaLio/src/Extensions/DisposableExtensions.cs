/*
 * Dispose helpers that swallow whatever exception Dispose or DisposeAsync throws and skip null
 * references.
 */
namespace WelsaLio.Extensions;

public static class DisposableExtensions
{
    /// <summary>
    /// Because of ref this, Dispose runs on the caller's own struct variable, not on a boxed copy,
    /// so any state Dispose changes stays visible to the caller.
    /// </summary>
    public static void NoBoxDisposeAndForget<T>(this ref T disposable) where T : struct, IDisposable
    {
        try
        {
            disposable.Dispose();
        }
        catch
        {
            // ignored
        }
    }

    public static void DisposeAndForget<T>(this T? disposable) where T : class, IDisposable
    {
        if (disposable == null)
        {
            return;
        }

        try
        {
            disposable.Dispose();
        }
        catch
        {
            // ignored
        }
    }

    public static async ValueTask DisposeAndForgetAsync<T>(this T? disposable) where T : class, IAsyncDisposable
    {
        if (disposable == null)
        {
            return;
        }

        try
        {
            // ConfigureAwait(false) keeps the continuation off the captured synchronization
            // context.
            await disposable.DisposeAsync().ConfigureAwait(false);
        }
        catch (Exception)
        {
            // ignored
        }
    }

    /// <summary>
    /// Passes the caller's struct by reference to AutoDisposableStruct.
    /// </summary>
    public static AutoDisposableStruct<T> AsAutoDisposable<T>(this ref T disposable) where T : struct, IDisposable =>
        new AutoDisposableStruct<T>(ref disposable);
}
