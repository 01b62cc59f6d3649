using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using WelsaLio.Extensions;

namespace WelsaLio.Streams;

public sealed class ApmStreamCopier : IApmStreamConsumer<long>, IAsyncResult
{
    /// <summary>
    /// The copy's output target. When the dispose flag is set, it is disposed either by EndConsume
    /// or when BeginConsume fails to start.
    /// </summary>
    private readonly Stream _destination;
    private readonly bool _disposeDestination;
    /// <summary>
    /// The read and write callbacks are created once in the constructor, so every Begin call in the
    /// copy loop reuses the same delegates.
    /// </summary>
    private readonly AsyncCallback _readCallback;
    private readonly AsyncCallback _writeCallback;
    /// <summary>
    /// One buffer serves every chunk. This works because each write is ended before the next read
    /// starts, so the buffer is never filled and written at the same time.
    /// </summary>
    private readonly byte[] _buffer = new byte[4096];
    private readonly TaskCompletionSource<long> _completion = new();
    private readonly Action<Task<long>> _completionContinuation;
    private long? _expectedConsumedBytes;
    private Stream? _source;
    private AsyncCallback? _userCallback;
    private object? _userState;
    /// <summary>
    /// Bytes returned by the latest read; after the write of that chunk is counted it is reset to
    /// -1.
    /// </summary>
    private int _lastReadCount;
    private long _consumedBytes;

    public ApmStreamCopier(Stream destination, bool dispose)
    {
        _destination = destination ?? throw new ArgumentNullException(StringDecryptor.Decrypt(-300954054));
        _disposeDestination = dispose;
        _readCallback = OnReadCompleted;
        _writeCallback = OnWriteCompleted;
        _completionContinuation = OnCompleted;
        // Once the completion gets a result or an exception, this continuation runs on the default
        // scheduler and invokes the caller's callback with this object.
        _completion.Task.ContinueWith(_completionContinuation, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default);
    }

    private void OnCompleted(Task<long> task)
    {
        _userCallback!(this);
    }

    private void OnWriteCompleted(IAsyncResult asyncResult)
    {
        try
        {
            _destination.EndWrite(asyncResult);
            // Bytes are counted only after EndWrite succeeds, so the total reflects what reached
            // the destination.
            _consumedBytes += _lastReadCount;
            _lastReadCount = -1;
            // Inside a callback nothing can be thrown to the caller, so a failure to start the
            // next read goes to the completion instead.
            BeginReadNext(false);
        }
        catch (Exception ex)
        {
            _completion.SetException(new IOException(StringDecryptor.Decrypt(-300954065), ex));
        }
    }

    private void OnReadCompleted(IAsyncResult asyncResult)
    {
        try
        {
            _lastReadCount = _source!.EndRead(asyncResult);
            // A zero-byte read marks the end of the source and finishes the copy.
            if (_lastReadCount > 0)
            {
                BeginWriteBuffer();
            }
            else
            {
                // With an expected length of 1000 and 800 bytes copied, the copy fails; with no
                // expected length, any total is accepted.
                if (_expectedConsumedBytes.HasValue && _expectedConsumedBytes != _consumedBytes)
                {
                    _completion.SetException(new IOException(_consumedBytes + StringDecryptor.Decrypt(-300953916) + _expectedConsumedBytes.Value + StringDecryptor.Decrypt(-300953884)));
                }
                else
                {
                    _completion.SetResult(_consumedBytes);
                }
            }
        }
        catch (Exception ex)
        {
            _completion.SetException(new IOException(StringDecryptor.Decrypt(-300953964), ex));
        }
    }

    private void BeginReadNext(bool throwOnError)
    {
        try
        {
            // The whole buffer is always requested; short reads still work because the write uses
            // _lastReadCount.
            _source!.BeginRead(_buffer, 0, _buffer.Length, _readCallback, null);
        }
        catch (Exception inner)
        {
            var exception = new IOException(StringDecryptor.Decrypt(-300953930), inner);
            // Only the first read, started from BeginConsume, throws to the caller.
            if (throwOnError)
            {
                throw exception;
            }

            _completion.SetException(exception);
        }
    }

    private void BeginWriteBuffer()
    {
        try
        {
            _destination.BeginWrite(_buffer, 0, _lastReadCount, _writeCallback, null);
        }
        catch (Exception ex)
        {
            _completion.SetException(new IOException(StringDecryptor.Decrypt(-300957318), ex));
        }
    }

    public IAsyncResult BeginConsume(Stream stream,
        AsyncCallback? callback, object? state)
    {
        // The source must be stored before the first read, because the read callbacks use it.
        _source = stream;
        _userCallback = callback;
        _userState = state;
        try
        {
            BeginReadNext(true);
            return this;
        }
        catch
        {
            if (_disposeDestination)
            {
                _destination.DisposeAndForget();
            }

            throw;
        }
    }

    public long EndConsume(IAsyncResult ar)
    {
        try
        {
            // Task.Result blocks until the copy ends and rethrows failures wrapped in
            // AggregateException. The argument is ignored in favour of this copier's own task.
            return _completion.Task.Result;
        }
        finally
        {
            if (_disposeDestination)
            {
                _destination.DisposeAndForget();
            }
        }
    }

    public object AsyncState => _userState!;
    public WaitHandle AsyncWaitHandle => ((IAsyncResult)_completion.Task).AsyncWaitHandle;
    public bool CompletedSynchronously => ((IAsyncResult)_completion.Task).CompletedSynchronously;
    public bool IsCompleted => ((IAsyncResult)_completion.Task).IsCompleted;

    public long? ExpectedConsumedBytes
    {
        get => _expectedConsumedBytes;
        set
        {
            // Null clears the expected length; zero or negative values are rejected.
            if (value is <= 0)
            {
                throw new ArgumentOutOfRangeException(value.ToString()! +
                                                      StringDecryptor.Decrypt(-300957388));
            }

            _expectedConsumedBytes = value;
        }
    }
}
