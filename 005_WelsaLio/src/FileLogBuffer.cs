/*
 * Buffers log entries in memory and writes them in batches to files chosen by each entry's date
 * under the configured base directory. AddLogItem appends under a lock and queues a flush through
 * a task factory on an OrderedTaskScheduler. It queues one only when the list goes from empty to
 * one entry. FlushLogItems swaps the list out under the same lock, then writes each entry as its
 * timestamp, level label, optional category and message. Entries added during a write go to the
 * fresh list and queue the next flush.
 */
using WelsaLio.Enums;
using WelsaLio.Extensions;
using WelsaLio.Logging;
using WelsaLio.Streams;
using WelsaLio.Tasks;
using Microsoft.Extensions.Logging;
using Microsoft.VisualStudio.Threading;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

internal sealed class FileLogBuffer
{
    /// <summary>
    /// Short labels written between the brackets of each line, for example Warning is written as
    /// Warn.
    /// </summary>
    private static readonly EnumNamesCache<LogLevel> _logLevelNameCache = new EnumNamesCache<LogLevel>()
        .With(LogLevel.Error, "Error")
        .With(LogLevel.Warning, "Warn")
        .With(LogLevel.Information, "Info")
        .With(LogLevel.Debug, "Debug")
        .With(LogLevel.Trace, "Trace");

    private readonly Action _flushLogItemsAction;
    private readonly FileLoggerConfiguration _configuration;
    private readonly TaskFactory _taskFactory = new TaskFactory(new OrderedTaskScheduler());
    private readonly object _syncLogItems = new object();
    private List<LogEntry> _logItems = new List<LogEntry>();

    public FileLogBuffer(FileLoggerConfiguration configuration)
    {
        _configuration = configuration;
        // Cached once so each StartNew reuses one delegate instead of converting the method group
        // again.
        _flushLogItemsAction = FlushLogItems;
    }

    private void FlushLogItems()
    {
        List<LogEntry> logItems = null;
        string baseDir = _configuration.BaseDir;
        lock (_syncLogItems)
        {
            if (_logItems.Count == 0)
                return;
            logItems = _logItems;
            // The fresh list is presized to the last batch, so a similar burst avoids regrowing
            // it.
            _logItems = new List<LogEntry>(_logItems.Count);
        }
        // Without a base directory the batch is dropped after the swap, so the next entry
        // schedules a flush again.
        if (string.IsNullOrWhiteSpace(baseDir))
            return;
        Span<LogEntry> logItemsAsSpan = logItems.AsSpan();
        var writerManager = default(FileLoggerWriterManager);
        try
        {
            // The manager is disposed in finally, so it is released even if a write throws partway
            // through a batch.
            writerManager.Initialize(_configuration);
            for (int index = 0; index < logItemsAsSpan.Length; index++)
            {
                ref LogEntry logItem = ref logItemsAsSpan[index];
                var kDate = logItem.GetTimestamp().Date;
                // The writer is looked up per entry by calendar date, so a batch that spans
                // midnight writes through two writers.
                var w = writerManager.GetWriter(kDate, baseDir);
                w.Write(logItem.GetTimestamp(), "yyyy-MM-dd HH:mm:ss.fff zzz");
                w.Write(" [");
                w.Write(_logLevelNameCache[logItem.GetLevel()]);
                w.Write("] ");
                if (!string.IsNullOrEmpty(logItem.GetCategory()))
                    w.Append('[').Append(logItem.GetCategory()).Append("] ");
                w.WriteLine(logItem.GetMessage());
            }
        }
        finally
        {
            writerManager.Dispose();
        }
    }

    internal void AddLogItem(in LogEntry logItem)
    {
        bool doFlush = false;
        lock (_syncLogItems)
        {
            _logItems.Add(logItem);
            // Only the add that makes the count 1 queues a flush. For example, three quick adds
            // give counts 1, 2 and 3, so one flush writes all three.
            doFlush = _logItems.Count == 1;
        }
        if (doFlush)
            _taskFactory.StartNew(_flushLogItemsAction).Forget();
    }
}
