/*
 * Copies a source stream into a destination stream with the Begin/End asynchronous pattern,
 * reusing one 4096-byte buffer: each finished read starts a write of the bytes read, and each
 * finished write adds them to the total and starts the next read. A zero-byte read ends the loop
 * and completes the task source, and any failure completes it with an IOException. The object is
 * itself the returned IAsyncResult, and EndConsume then yields the total.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using WelsaLio.Extensions;

namespace WelsaLio.Streams;

/// <summary>
/// Copies the data from the source stream to the destination stream.
/// </summary>
public sealed class ApmStreamCopier : IApmStreamConsumer<long>, IAsyncResult
{
    private readonly Stream _destination;
    private readonly bool _disposeDestinationOnCopyCompletion;
    private readonly AsyncCallback _sourceRead;
    private readonly AsyncCallback _destinationWrite;
    private readonly byte[] _buffer = new byte[4096];
    private readonly TaskCompletionSource<long> _completion = new();
    private readonly Action<Task<long>> _invokeCallback;
    private Stream? _source;
    private AsyncCallback? _callback;
    private long _consumed;
    private int _read;
    /// <summary>
    /// If expected, checked when the reading is completed.
    /// </summary>
    private long? _expectedConsumedBytes;

    /// <summary>
    /// Creates the <see cref="ApmStreamCopier"/> object.
    /// </summary>
    /// <param name="destination">The destination</param>
    /// <param name="dispose">Whether to dispose the <see cref="destination"/> on copy completion</param>
    /// <exception cref="ArgumentNullException">The destination is null</exception>
    public ApmStreamCopier(Stream destination, bool dispose)
    {
        _destination = destination ?? throw new ArgumentNullException(nameof(destination));
        _disposeDestinationOnCopyCompletion = dispose;
        // Each delegate is created once here, so every read and write in the loop reuses the same
        // callback instance.
        _sourceRead = OnSourceReadCompleted;
        _destinationWrite = OnDestinationWriteCompleted;
        _invokeCallback = InvokeCallback;
        // Fires the caller's callback on the default scheduler when the task completes, whether
        // with a result or an exception.
        _completion.Task.ContinueWith(_invokeCallback, CancellationToken.None, TaskContinuationOptions.None, 
            TaskScheduler.Default);
    }

    private void InvokeCallback(Task<long> _)
    {
        _callback?.Invoke(this);
    }

    private void OnDestinationWriteCompleted(IAsyncResult ar)
    {
        try
        {
            _destination.EndWrite(ar);
            // The chunk is counted only after EndWrite succeeds, so a failed write is left out of
            // the total.
            _consumed += _read;
            _read = -1;

            // read more bytes and continue
            ReadAsyncCore(propagateException: false);
        }
        catch (Exception ex)
        {
            _completion.SetException(new IOException("Failed to write data to destination stream.", ex));
        }
    }

    private void OnSourceReadCompleted(IAsyncResult ar)
    {
        try
        {
            _read = _source!.EndRead(ar);

            if (_read > 0)
            {
                WriteAsyncCore();
            }
            else
            {
                // With 10000 expected and an 8192-byte source, two 4096-byte chunks are counted,
                // then the zero-byte read finds 8192 ≠ 10000 and fails.
                if (_expectedConsumedBytes != null && _expectedConsumedBytes != _consumed)
                {
                    _completion.SetException(new IOException(_consumed + " bytes were consumed but " +
                                                             _expectedConsumedBytes.Value + " bytes were expected."));
                }
                else
                {
                    _completion.SetResult(_consumed);
                }
            }
        }
        catch (Exception ex)
        {
            _completion.SetException(new IOException("Failed to read data from source stream.", ex));
        }
    }

    private void ReadAsyncCore(bool propagateException = true)
    {
        try
        {
            // The whole buffer can be reused because a new read begins only after the previous
            // write has ended.
            _source!.BeginRead(_buffer, 0, _buffer.Length, _sourceRead, state: null);
        }
        catch (Exception ex)
        {
            var e = new IOException("Failed to initiate an asynchronous read from the source stream.", ex);
            if (propagateException)
            {
                throw e;
            }
            
            _completion.SetException(e);
        }
    }

    private void WriteAsyncCore()
    {
        try
        {
            // Only the bytes just read are written: a 100-byte read writes 100 bytes.
            _destination.BeginWrite(_buffer, 0, _read, _destinationWrite, state: null);
        }
        catch (Exception ex)
        {
            // no need for propagateException bool because only can be called from OnSourceReadCompleted
            _completion.SetException(
                new IOException("Failed to initiate an asynchronous write to the destination stream.", ex));
        }
    }

    /// <inheritdoc />
    public IAsyncResult BeginConsume(Stream stream, AsyncCallback? callback, object? state)
    {
        _source = stream;
        _callback = callback;
        AsyncState = state;

        try
        {
            // Here a failure to start the first read is thrown straight to the caller instead of
            // being stored in the task.
            ReadAsyncCore();
            return this;
        }
        catch
        {
            // On a failed start no IAsyncResult is returned, so the destination is disposed here
            // when requested before rethrowing.
            if (_disposeDestinationOnCopyCompletion)
            {
                _destination.DisposeAndForget();
            }

            throw;
        }
    }

    /// <inheritdoc />
    public long EndConsume(IAsyncResult ar)
    {
        try
        {
            // Blocks until the copy ends and takes the result from this object's own task; a
            // stored IOException surfaces wrapped in an AggregateException.
            return _completion.Task.Result;
        }
        finally
        {
            if (_disposeDestinationOnCopyCompletion)
            {
                _destination.DisposeAndForget();
            }
        }
    }

    #region IAsyncResult members
    
    /// <inheritdoc />
    public object? AsyncState { get; private set; }

    /// <inheritdoc />
    public WaitHandle AsyncWaitHandle => ((IAsyncResult)_completion.Task).AsyncWaitHandle;

    /// <inheritdoc />
    public bool CompletedSynchronously => ((IAsyncResult)_completion.Task).CompletedSynchronously;

    /// <inheritdoc />
    public bool IsCompleted => ((IAsyncResult)_completion.Task).IsCompleted;

    /// <summary>
    /// If set, checked when the reading completes.
    /// </summary>
    public long? ExpectedConsumedBytes
    {
        get => _expectedConsumedBytes;
        set
        {
            // A null value does not match the pattern, so assigning null clears the check; only
            // zero or negative values throw.
            if (value is <= 0)
            {
                throw new ArgumentOutOfRangeException(value + "cannot be negative or zero.");
            }

            _expectedConsumedBytes = value;
        }
    }

    #endregion
}
