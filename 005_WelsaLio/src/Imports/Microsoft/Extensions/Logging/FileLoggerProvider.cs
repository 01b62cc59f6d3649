/*
 * Collects LogRecords from loggers into a locked list and writes them to files in background
 * batches. Enqueue schedules a write task only when the list goes from empty to one record. The
 * task swaps the list out under the lock, so records added afterwards start a new batch and a new
 * task on the same TaskFactory. Each written line holds the timestamp, a short level tag, an
 * optional bracketed category and the message. The writer for each record is picked by the
 * record's date.
 */
using System.Threading.Tasks;
using WelsaLio.Enums;
using WelsaLio.Extensions;
using WelsaLio.Logging;
using WelsaLio.Pooling;
using WelsaLio.Streams;
using WelsaLio.Tasks;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.ObjectPool;
using Microsoft.VisualStudio.Threading;

// ReSharper disable once CheckNamespace

namespace WelsaLio.Imports.Microsoft.Extensions.Logging;
/// <summary>
///     A file based logger that batches writes.
/// </summary>
sealed partial class FileLoggerProvider
{
    public FileLoggerProvider(FileLoggerConfiguration config)
    {
        mConfig = config;
        mBackgroundWriteAction = WriteProcAsync;
    }

    private void WriteProcAsync()
    {
        List<LogRecord> localWriteQueue = null;
        var baseDir = mConfig.BaseDir;
        // Returns before touching the queue, so pending records stay queued.
        if (string.IsNullOrWhiteSpace(baseDir))
        {
            return;
        }

        lock (mWriteQueueLock)
        {
            if (mWriteQueue.Count == 0)
            {
                return;
            }

            // Swaps in a fresh list of the same size, so file writing happens outside the lock and
            // Enqueue is not held up by I/O.
            localWriteQueue = mWriteQueue;
            mWriteQueue = new List<LogRecord>(localWriteQueue.Count);
        }

        var logRecordSpan = localWriteQueue.AsSpan();
        using var resourcePool = new FileLoggerResourcePool(mConfig);
        for (var recordIdx = 0; recordIdx < logRecordSpan.Length; recordIdx++)
        {
            ref var logRecord = ref logRecordSpan[recordIdx];

            // writer date based on 'date' portion of timestamp
            var datePart = logRecord.LocalTimestamp.Date;
            // The writer is requested per record by calendar date, so a batch that crosses
            // midnight can use two writers; all of them come from the pool, which is disposed when
            // the batch ends.
            var writerStream = resourcePool.GetWriter(datePart, baseDir);

            writerStream.Write(logRecord.LocalTimestamp, TimestampFormat);

            // Log level...
            writerStream.Write(' ');

            writerStream.Write(sLogLevelNames[logRecord.LogLevel]);

            // logger name
            writerStream.Write(' ');

            if (!string.IsNullOrEmpty(logRecord.CategoryName))
                writerStream.Append('[').Append(logRecord.CategoryName).Append(']');

            writerStream.WriteLine(logRecord.Message);
        }
    } // WriteProcAsync(...)

    /// <summary>
    /// Maps five levels to the three-letter tags written into each line.
    /// </summary>
    private static readonly EnumNamesCache<LogLevel> sLogLevelNames = new EnumNamesCache<LogLevel>()
        .With(LogLevel.Error, "ERR")
        .With(LogLevel.Warning, "WRN")
        .With(LogLevel.Information, "INF")
        .With(LogLevel.Debug, "DBG")
        .With(LogLevel.Trace, "TRC");

    internal void Enqueue(in LogRecord fileLogRecord)
    {
        var startNew = false;
        lock (mWriteQueueLock)
        {
            mWriteQueue.Add(fileLogRecord);
            // True only for the first record since the last swap; for example, a third Enqueue
            // into a queue already holding two records starts nothing.
            startNew = mWriteQueue.Count == 1;
        }

        // Dispatch the write procedure _ONLY IF_ we don't already have
        // one dispatched.
        if (startNew)
        {
            mWriteTaskFactory.StartNew(mBackgroundWriteAction).Forget();
        }
    }

    private readonly FileLoggerConfiguration mConfig;
    private readonly TaskFactory mWriteTaskFactory = new(new OrderedTaskScheduler());
    private readonly object mWriteQueueLock = new object();
    private readonly Action mBackgroundWriteAction;

    private List<LogRecord> mWriteQueue = new List<LogRecord>();
} // class FileLoggerProvider
