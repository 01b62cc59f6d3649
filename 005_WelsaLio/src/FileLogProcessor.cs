/*
 * Buffers log entries in a lock-guarded list and writes them to files on background tasks from a
 * TaskFactory built on WelsaLio.Tasks.OrderedTaskScheduler. Enqueue starts a task only when the
 * list was empty. WriteQueuedEntries takes the whole list and writes each entry as timestamp,
 * level name, optional bracketed category and message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using WelsaLio.Enums;
using WelsaLio.Streams;
using Microsoft.Extensions.Logging;
using Microsoft.VisualStudio.Threading;

internal sealed class FileLogProcessor
{
    private readonly Action _writeQueuedEntries;
    private readonly WelsaLio.Logging.FileLoggerConfiguration _configuration;
    private readonly TaskFactory _taskFactory = new TaskFactory(new WelsaLio.Tasks.OrderedTaskScheduler());
    private readonly object _sync = new object();
    private List<LogEntry> _queue = new List<LogEntry>();

    public FileLogProcessor(WelsaLio.Logging.FileLoggerConfiguration configuration)
    {
        _configuration = configuration;
        _writeQueuedEntries = new Action(WriteQueuedEntries);
    }

    /// <summary>
    /// Level names are fetched from ProtectedStrings once and cached for every write.
    /// </summary>
    private static readonly EnumNamesCache<LogLevel> LogLevelNames = new EnumNamesCache<LogLevel>()
        .With(LogLevel.Error, ProtectedStrings.Get(1128893957))
        .With(LogLevel.Warning, ProtectedStrings.Get(1128894009))
        .With(LogLevel.Information, ProtectedStrings.Get(1128894002))
        .With(LogLevel.Debug, ProtectedStrings.Get(1128893991))
        .With(LogLevel.Trace, ProtectedStrings.Get(1128894043));

    private void WriteQueuedEntries()
    {
        List<LogEntry> entries = null;
        string baseDir = _configuration.BaseDir;
        // Nothing is written while BaseDir is null, empty or whitespace.
        if (string.IsNullOrWhiteSpace(baseDir))
        {
            return;
        }

        lock (_sync)
        {
            if (_queue.Count == 0)
            {
                return;
            }

            // The lock covers only the swap. The new list is pre-sized to the batch just taken,
            // and the file writes then run without blocking Enqueue.
            entries = _queue;
            _queue = new List<LogEntry>(_queue.Count);
        }

        Span<LogEntry> span = WelsaLio.Extensions.ListExtensions.AsSpan<LogEntry>(entries);
        LogFileWriters writers = default;
        try
        {
            writers.Initialize(_configuration);
            for (int i = 0; i < span.Length; i++)
            {
                ref LogEntry entry = ref span[i];
                DateTime date = entry.Timestamp.Date;
                // The writer is chosen by the entry's date, with the time dropped, plus the base
                // directory. The finally block disposes the writers even if a write throws.
                StreamWriter writer = writers.GetWriter(date, baseDir);
                WriterExtensions.Write<StreamWriter>(writer, entry.Timestamp, ProtectedStrings.Get(1128894031));
                writer.Write(ProtectedStrings.Get(1128896252));
                writer.Write(LogLevelNames[entry.LogLevel]);
                writer.Write(ProtectedStrings.Get(1128896252));
                if (!string.IsNullOrEmpty(entry.Category))
                {
                    WriterExtensions.Append<StreamWriter>(
                        WriterExtensions.Append<StreamWriter>(
                            WriterExtensions.Append<StreamWriter>(writer, '['),
                            entry.Category),
                        ProtectedStrings.Get(1128896966));
                }

                writer.WriteLine(entry.Message);
            }
        }
        finally
        {
            writers.Dispose();
        }
    }

    internal void Enqueue(in LogEntry entry)
    {
        bool startWriting = false;
        lock (_sync)
        {
            _queue.Add(entry);
            // True only when this add made the count one. Example: three entries added before the
            // task swaps the list start one task, which writes all three.
            startWriting = _queue.Count == 1;
        }

        if (startWriting)
        {
            _taskFactory.StartNew(_writeQueuedEntries).Forget();
        }
    }
}
