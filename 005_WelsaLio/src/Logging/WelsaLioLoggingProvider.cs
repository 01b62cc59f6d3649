/*
 * Connects two local named-pipe clients, one for application logs and one for the provider's own
 * logs, and hands out WelsaLioLogger instances that write to them. Connect must finish before
 * CreateLogger: it opens both pipes concurrently, optionally runs a handshake, then starts the
 * writers and logs a first message through the internal logger. Because the instance is only
 * returned after Connect ends, the internal logger always gets its own new
 * LoggerExternalScopeProvider. Each later logger captures whatever scope provider is set when it
 * is created.
 */
using WelsaLio.Pooling;
using WelsaLio.Streams;
using Microsoft.Extensions.Logging;
using Microsoft.VisualStudio.Threading;
using System;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;

namespace WelsaLio.Logging;
/// <summary>
/// Provides a logging endpoint for WelsaLio to other applications via named pipes.
/// </summary>
public class WelsaLioLoggingProvider : ILoggerProvider, ISupportExternalScope {
  private SemaphoreSlim? _semaphore;
  private IExternalScopeProvider? _scopeProvider;
  private MessagePipeStream<NamedPipeClientStream>? _balanceLogsStream;
  private MessagePipeStream<NamedPipeClientStream>? _internalLogsStream;
  private ILogger? _internalLogger;

  /// <summary>
  /// Get a connected logging provider for WelsaLio (after AwaitConnection.)
  /// </summary>
  /// <param name="verifyConnect">Like BalanceLogs, ":verify" is appended unless this is set to false.</param>
  public static async Task<WelsaLioLoggingProvider> Connect(bool loadLibrary = true, bool verifyConnect=true) {
    // With defaults the pipe names are "WelsaLioLog.LIB:verify" and "WelsaLioLog.INTERNAL:verify".
    string load = !loadLibrary ? "NOLIB" : "LIB";
    // Verification needs a reply from the server, so verifying pipes are opened InOut and the
    // others Out only.
    string verify = verifyConnect ? ":verify" : "";
    var p = new WelsaLioLoggingProvider();
    p._semaphore = new SemaphoreSlim(1);
    // "." means the local machine.
    var connection = new NamedPipeClientStream(
      ".", $"WelsaLioLog.{load}{verify}", verifyConnect ? PipeDirection.InOut : PipeDirection.Out, PipeOptions.WriteThrough | PipeOptions.Asynchronous);
    p._balanceLogsStream = new MessagePipeStream<NamedPipeClientStream>(connection);

    // The variable is reused for the second pipe, since the first pipe is now held by
    // _balanceLogsStream.
    connection = new(
      ".", $"WelsaLioLog.INTERNAL{verify}", verifyConnect ? PipeDirection.InOut : PipeDirection.Out, PipeOptions.WriteThrough | PipeOptions.Asynchronous);
    p._internalLogsStream = new MessagePipeStream<NamedPipeClientStream>(connection);

    // The two connects run concurrently, and the await completes only when both servers have
    // accepted.
    await Task.WhenAll(p._balanceLogsStream.ClientPipe.ConnectAsync(), p._internalLogsStream.ClientPipe.ConnectAsync());
    // Must start once connected.

    if (verifyConnect) {
      // The payload is written directly, before StartWriting, and each server must answer with the
      // byte '1'. ReadByte blocks synchronously, and end of stream (-1) also fails the check.
      ReadOnlyMemory<byte> tt = new byte[] { 0, (byte)'c', 0, 0 }; // Test payload
      await Task.WhenAll(p._balanceLogsStream.NonFlushingWriteAsync(tt), p._internalLogsStream.NonFlushingWriteAsync(tt));
      if (p._balanceLogsStream.ClientPipe.ReadByte() != '1') { throw new InvalidOperationException("Unable to verify logging connection - balance test "); }
      if (p._internalLogsStream.ClientPipe.ReadByte() != '1') { throw new InvalidOperationException("Unable to verify logging connection - internal test "); }
    }

    // Writers start only after a successful handshake, so a failed verification throws before
    // either writer runs.
    p._balanceLogsStream.StartWriting();
    p._internalLogsStream.StartWriting();
    p._internalLogger = p.CreateInternalLogger();

    p._internalLogger.LogInformation("WelsaLio logging service connected and initialized.");
    return p;
  }

  private ILogger CreateInternalLogger() {
    // The internal logger uses the "Logging" category and drops anything below Information.
    return new WelsaLioLogger(_internalLogsStream!, "Logging", LogLevel.Information, _scopeProvider ?? new LoggerExternalScopeProvider());
  }

  public ILogger CreateLogger(string categoryName) {
    if (_balanceLogsStream is null) throw new InvalidOperationException("Call Connect() first");
    // Application loggers accept Debug and above, so Trace messages are dropped.
    return new WelsaLioLogger(_balanceLogsStream, categoryName, LogLevel.Debug, _scopeProvider ?? new LoggerExternalScopeProvider());
  }

  public void Dispose() {
    this._internalLogsStream!.Dispose();
  }

  public void SetScopeProvider(IExternalScopeProvider scopeProvider) {
    // Only loggers created after this call see the new provider, because each logger keeps the
    // provider it was given.
    _scopeProvider = scopeProvider;
  }
}
