/*
 * Each Log call builds a line from the scope strings, the category, the message and any exception.
 * It encodes the line with the pipe's encoding into a pooled buffer after a single log-level byte,
 * then queues it on the pipe without awaiting. A PendingWrite owns the buffer, the message and a
 * ten-second cancellation for that write, and a continuation disposes it once the write task ends.
 * Exceptions from formatting or queueing are swallowed, so logging never throws to the caller.
 * Dispose waits for the pipe to drain on Windows, then disposes the pipe.
 */
using WelsaLio.Extensions;
using WelsaLio.Pooling;
using WelsaLio.Streams;
using Microsoft.Extensions.Logging;
using Microsoft.VisualStudio.Threading;
using System;
using System.Buffers;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

/// <summary>
/// Produces logs to be consumed by other processes: a log level byte followed by "[scopes] [category]: message".
/// </summary>
/// <param name="pipe">Message pipe the encoded log lines are written to.</param>
internal sealed class WelsaLioLogger(
  MessagePipeStream<NamedPipeClientStream> pipe,
  string categoryName,
  LogLevel minLevel,
  IExternalScopeProvider scopeProvider) : ILogger, IDisposable, IAsyncDisposable {
  private readonly MessagePipeStream<NamedPipeClientStream> _pipe = pipe;
  private readonly string _categoryName = categoryName;
  private readonly LogLevel _minLevel = minLevel;
  private readonly IExternalScopeProvider _scopeProvider = scopeProvider;

  private sealed class PendingWrite : IDisposable {
    private readonly CancellationTokenSource _cancellationSource;
    public PipeMessage message;
    public byte[]? buffer;

    public PendingWrite() {
      // The token cancels after ten seconds, which limits how long one queued write can wait.
      _cancellationSource = new(TimeSpan.FromSeconds(10));
    }

    public CancellationToken GetToken() => _cancellationSource.Token;

    public void Dispose() {
      _cancellationSource.Dispose();
      // The buffer is returned here rather than in Log, because the pipe still reads from it until
      // the write completes.
      if (buffer != null) ArrayPool<byte>.Shared.Return(buffer);
      DisposableExtensions.NoBoxDisposeAndForget(ref message);
    }
  }

  /// <summary>
  /// A cached static delegate avoids allocating a new one on every call; the PendingWrite travels
  /// as the state argument.
  /// </summary>
  private static readonly Action<Task, object?> s_faultLoggerContinuation = CatchCompleteDisposableAndForget;
  private static void CatchCompleteDisposableAndForget(Task before, object? disposable)
  {
    PendingWrite disposable1 = (PendingWrite)disposable!;
    // With TaskContinuationOptions.None this runs whether the write succeeded, faulted or was
    // cancelled, so resources are always released.
    DisposableExtensions.DisposeAndForget(disposable1);
  }

  public IDisposable BeginScope<TState>(TState state) {
    return _scopeProvider.Push(state!);
  }

  public bool IsEnabled(LogLevel logLevel) {
    return logLevel >= _minLevel;
  }

  public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter) {
    if (!IsEnabled(logLevel)) {
      return;
    }

    byte[]? tempBytes = null;
    try {
      // For example, with scope "req1", category "Api" and message "ok", the line becomes "[req1]
      // [Api]: ok".
      string id = string.IsNullOrEmpty(_categoryName) ? state.WithException(exception, formatter) :
        $"[{_categoryName}]: {state.WithException(exception, formatter)}";
      id = AppendScope(id);

      var encoder = _pipe.Encoding;
      // The extra byte holds the level. Rent may return a larger array, so expectedBytes, not the
      // array length, bounds the message.
      var expectedBytes = encoder.GetByteCount(id) + 1;
      tempBytes = ArrayPool<byte>.Shared.Rent(expectedBytes);
      tempBytes[0] = (byte)logLevel; // log level
      encoder.GetBytes(id, 0, id.Length, tempBytes, 1);

      PendingWrite postAndForget = new() {
        buffer = tempBytes,
        message = new(tempBytes, 0, expectedBytes, encoder)
      };

      // By relying on the pipe to do the call while we don't await the task alone.
      _pipe.WriteAsync(in postAndForget.message, postAndForget.GetToken())
        .AsTask().ContinueWith(
          s_faultLoggerContinuation, postAndForget, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default)
        .Forget();
      // Clearing the local hands ownership to PendingWrite, so the finally block does not return a
      // buffer the pipe is still using.
      tempBytes = null;
    } catch (Exception) {
    } finally {
      if (tempBytes != null) {
        ArrayPool<byte>.Shared.Return(tempBytes);
      }
    }
  }

  private string AppendScope(string id) {
    var builder = Pools.StringBuilderPool.Get();
    try {
      // Only string scopes are included, each wrapped in brackets and separated by spaces; other
      // scope types are skipped.
      _scopeProvider.ForEachScope((state, builder) => {
        if (state is not null) {
          if (state is string str) {
            if (builder.Length > 0) {
              builder.Append(' ');
            }

            builder.Append('[').Append(str).Append(']');
          }
        }

      }, builder);

      // When there is no string scope, the original id is returned unchanged.
      if (builder.Length > 0) {
        builder.Append(' ').Append(id);
        id = builder.ToString();
        return id;
      }
    } finally {
      Pools.StringBuilderPool.Return(builder);
    }

    return id;
  }

  public void Dispose() {
    try {
      if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows)) {
        // WaitForPipeDrain is Windows-only; it blocks until the reader has consumed the bytes
        // already written.
        _pipe.BaseStream.WaitForPipeDrain();
      }

      _pipe.Dispose();
    } catch (Exception) {
    }
  }

  public ValueTask DisposeAsync() {
    // Disposal is fully synchronous, so the returned ValueTask is already complete.
    Dispose();
    return new ValueTask(Task.CompletedTask);
  }
}
