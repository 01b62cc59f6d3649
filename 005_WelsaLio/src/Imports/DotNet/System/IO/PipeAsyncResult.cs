/*
 * Tracks one asynchronous read or write on a PipeStream as an IAsyncResult. The write constructor
 * sends a PipeMessage's buffer with a single BeginWrite. The read constructor fills a growable
 * MemoryStream chunk by chunk, queuing further reads until the pipe reports the message complete.
 * Either path ends in Done, which sets the wait event and invokes the user callback, and errors
 * are kept for GetException instead of being thrown from callbacks. After construction, callers
 * start the work with ReadAsync or WriteAsync.
 */
using System.IO.Pipes;
using System.Threading;
using WelsaLio.Extensions;
using WelsaLio.Streams;

namespace WelsaLio.Imports.DotNet.System.IO;

#pragma warning disable CA1416
// ReSharper disable once InconsistentNaming
internal sealed class PipeAsyncResult : IAsyncResult
{
    public PipeAsyncResult(PipeMessage pm, PipeStream ps, AsyncCallback callback, object state)
    {
        mRead = false;
        mMessage = pm;
        mStream = null;
        mUserPipeStream = ps;
        mUserCallback = callback;
        mCompletionCallback = OnWriteAsyncComplete;
        mAsyncState = state;
    }


    public PipeAsyncResult(PipeStream ps, AsyncCallback callback, object state)
    {
        mUserPipeStream = ps;
        mRead = true;
        mStream = new MemoryStream(1024);
        mUserCallback = callback;
        mCompletionCallback = OnAsyncComplete;
        mAsyncState = state;
    }


    /// <summary>
    /// When the buffer is full, its length grows by half, rounded up, so 1024 bytes become 1536.
    /// The read then targets the unused tail of the underlying buffer, starting at the current
    /// position.
    /// </summary>
    private void QueueAnotherRead(bool recoverable)
    {
        try
        {
            if (mStream.Position == mStream.Length)
            {
                mStream.SetLength(
                                  (long)Math.Ceiling(
                                                     mStream.Length * 1.5f
                                                    )
                                 );
            }

            var toRead = (int)(mStream.Length - mStream.Position);
            mUserPipeStream.BeginRead(mStream.GetBuffer(), (int)mStream.Position, toRead, mCompletionCallback, null);
        }
        catch (Exception e) when (recoverable)
        {
            // Only reads queued from a completion callback pass recoverable true; the first read,
            // started from ReadAsync, lets its exception reach the caller.
            mIoException = e;
            Done();
        }
    }


    private void QueueAsyncWrite(bool recoverable)
    {
        try
        {
            var buff = mMessage.Buffer;
            mUserPipeStream.BeginWrite(buff.Array, buff.Offset, buff.Count, mCompletionCallback, null);
        }
        catch (Exception e) when (recoverable)
        {
            mIoException = e;
            Done();
        }
    }

    /// <summary>
    /// Advances the position by the bytes received and finishes only when the message is complete
    /// or EndRead fails. Otherwise it queues another read, and a failure there calls Done itself,
    /// so Done is not called twice.
    /// </summary>
    private void OnAsyncComplete(IAsyncResult result)
    {
        var result1 = default(bool);
        try
        {
            var count = mUserPipeStream.EndRead(result);
            mStream.Position += count;

            // _userPipeStream.IsMessageComplete is native call heavy, so cache it
            var isMessageComplete = mUserPipeStream.IsMessageComplete;

            if (isMessageComplete)
            {
                // need to reset length for last chunk since GetBuffer might return
                // a buffer somewhat bigger than actual length
                mStream.SetLength(mStream.Position);
                mStream.Position = 0;
                result1 = true;
            }
            else
            {
                QueueAnotherRead(true);
            }
        }
        catch (Exception e)
        {
            mIoException = e;
            result1 = true;
        }

        if (result1)
        {
            Done();
        }
    }

    /// <summary>
    /// Finishes whether or not EndWrite succeeds; any error is stored for GetException.
    /// </summary>
    private void OnWriteAsyncComplete(IAsyncResult result)
    {
        try
        {
            mUserPipeStream.EndWrite(result);
        }
        catch (Exception e)
        {
            mIoException = e;
        }

        Done();
    }

    internal void CleanupMessage()
    {
        DisposableExtensions.NoBoxDisposeAndForget(ref mMessage);
    }

    private void Done()
    {
        mEvent.Set();
        mUserCallback?.Invoke(this);
    }

    /// <summary>
    /// Exposes the stream's whole capacity, 1024 bytes from the read constructor, as its length, so
    /// the first read can ask for that many bytes.
    /// </summary>
    internal void ReadAsync()
    {
        mStream.SetLength(mStream.Capacity);
        QueueAnotherRead(false);
    }

    internal void WriteAsync()
    {
        QueueAsyncWrite(false);
    }

    internal MemoryStream GetBuffer() => mStream;

    internal ref readonly PipeMessage Message => ref mMessage;

    internal Exception GetException() => mIoException;

    public object AsyncState => mAsyncState;

    public WaitHandle AsyncWaitHandle => mEvent.WaitHandle;

    public bool CompletedSynchronously => false;

    public bool IsCompleted => mEvent.IsSet;

    public bool IsReadOp() => mRead;

    private readonly bool mRead;
    private readonly AsyncCallback mUserCallback;
    private readonly AsyncCallback mCompletionCallback;
    private Exception mIoException;

    private readonly ManualResetEventSlim mEvent = new ManualResetEventSlim();

    private readonly object mAsyncState;

    // User message specific data
    private PipeMessage mMessage;
    private readonly MemoryStream mStream;
    private readonly PipeStream mUserPipeStream;
} // PipeAsyncResult
