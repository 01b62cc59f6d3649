using WelsaLio.Pooling;
using Microsoft.VisualStudio.Threading;
using System;
using System.Threading.Tasks;

namespace WelsaLio.Extensions;

/// <summary>
/// Helpers that start disposal without waiting for it to finish.
/// </summary>
public static class DisposableExtensions {
  /// <summary>
  /// Disposes an instance where type is unknown (and therefore boxes). Remove value after this - it is
  /// equivelant to a double-dispose.
  /// </summary>
  public static void NoBoxDisposeAndForget<T>(ref T obj) {
    // The caller's variable is cleared before disposal starts, so a later dispose through it sees
    // only the default value.
    T temp = obj;
    obj = default!; // Avoid double dispose if awaited within lambda
    _ = DisposeAndForget(temp);
  }

  /// <summary>
  /// Asynchronously dispose <paramref name="obj"/>. Note that it's not closing DOWN in here - this method will return
  /// quickly while leaving the job to disposal tasks.
  /// </summary>
  [Obsolete("Redesigning to not forget bg tasks.")]
  public static async Task DisposeAndForget<T>(T obj) {
    // Returns control to the caller before any disposal work runs.
    await Task.Yield();
    try {
      // Values that implement neither interface, including null, fail the switch, and the empty
      // catch swallows that.
      await Task.WhenAll(
        obj switch {
          IAsyncDisposable iasd => iasd.DisposeAsync().AsTask(),
          IDisposable id => Task.Run(id.Dispose),
        });
    } catch (Exception) {
    }
  }
}
