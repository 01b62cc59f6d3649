/*
 * Writes log lines in the background to daily UTF-8 text files. OnLogAvailable queues each entry
 * under a lock, and the enqueue that finds the queue empty starts a thread-pool item to drain it.
 * The drain writes each entry through StreamsManager. StreamsManager opens one appending writer
 * per calendar date, in a folder built from the base path, an optional year, the suffix and the
 * provider name. After each drain all writers are closed, so files stay open only while a batch is
 * written. With an empty base path, lines go to a discarding writer.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;

namespace WelsaLio.Logging.Providers
{
    public class AppendFileProvider : AbstractLogProvider
    {
        private readonly object _logQueueLockObj = new object();
        private readonly Queue<AppendLogEntry> _logEntries = new Queue<AppendLogEntry>();
        private readonly StreamsManager _streams;
        /// <summary>
        /// Set by OnDispose; from then on each written line is flushed at once.
        /// </summary>
        private bool _isDisposing = false;
        /// <summary>
        /// Stored once so every QueueUserWorkItem call reuses the same delegate.
        /// </summary>
        private readonly WaitCallback _writeLogTask;

        private struct AppendLogEntry
        {
            internal AppendLogEntry(LoggingLevel logl, string str)
            {
                LogLevel = logl;
                LogString = str;
                // Now is read first because it refreshes the cached string copied on the next
                // line.
                LogDateTime = CurrentTime.Now;
                LogDateTimeStr = CurrentTime.CachedTimeString;
            }
            internal DateTime LogDateTime { get; }
            internal string LogDateTimeStr { get; }
            internal LoggingLevel LogLevel { get; }
            internal string LogString { get; }
        }

        private class StreamsManager
        {
            private bool _appendYear = false;
            private string _basePath = "";
            private string _suffix = "";
            /// <summary>
            /// Writes to Stream.Null are discarded; this writer is never added to the list, so
            /// Clear never disposes it.
            /// </summary>
            private readonly StreamWriter _cachedNullWriter = new StreamWriter(Stream.Null);
            private readonly Func<DateTime, StreamWriter> StreamFactoryDelegate;
            /// <summary>
            /// Keyed by the entry's date (midnight), so each day has one writer. The list below
            /// also keeps writers dropped from the map by UpdateBasePath until Clear disposes them.
            /// </summary>
            private readonly ConcurrentDictionary<DateTime, StreamWriter> _openedStreams = new ConcurrentDictionary<DateTime, StreamWriter>();
            private List<StreamWriter> _openedStreamsList = new List<StreamWriter>();
            public StreamsManager()
            {
                StreamFactoryDelegate = StreamFactory;
            }

            private StreamWriter StreamFactory(DateTime arg)
            {
                string finalPath = _basePath;

                if (_appendYear)
                {
                    // Resulting file: base\<yyyy>\<suffix>\<name>\<yyyyMMdd>.txt, with empty parts
                    // skipped.
                    finalPath = Path.Combine(finalPath, arg.ToString("yyyy"));
                }

                if (!string.IsNullOrEmpty(_suffix))
                {
                    finalPath = Path.Combine(finalPath, _suffix);
                }

                if (!string.IsNullOrEmpty(AppendName))
                {
                    finalPath = Path.Combine(finalPath, AppendName);
                }

                // Creates missing folders; a failure here throws into AppendLog's catch.
                Directory.CreateDirectory(finalPath);
                string exactFileName = arg.ToString("yyyyMMdd");
                // Append mode keeps earlier lines, and FileShare.Read lets others read the file
                // meanwhile. The 4096-byte buffer holds text until a flush or dispose.
                var streamWriter = new StreamWriter(new FileStream(
                        Path.Combine(finalPath, exactFileName + ".txt"),
                        FileMode.Append, FileAccess.Write, FileShare.Read),
                        Encoding.UTF8, 4096);

                _openedStreamsList.Add(streamWriter);
                return streamWriter;
            }

            public StreamWriter OpenStream(DateTime dateTime)
            {
                if (string.IsNullOrEmpty(_basePath))
                {
                    return _cachedNullWriter;
                }
                return _openedStreams.GetOrAdd(dateTime, StreamFactoryDelegate);
            }
            public void UpdateBasePath(string path, bool appendYear, string suffix)
            {
                // Unchanged settings keep the cached writers. A change empties the map, so the
                // next write opens a file under the new path.
                if (path == _basePath && appendYear == _appendYear && suffix == _suffix)
                {
                    return;
                }

                _appendYear = appendYear;
                _basePath = path;
                _suffix = suffix;
                _openedStreams.Clear();
            }

            public void Clear()
            {
                _openedStreams.Clear();
                _openedStreamsList.ForEach(x => x.TryDispose());
                _openedStreamsList.Clear();
            }

            public string AppendName { get; set; }
        }

        public AppendFileProvider(string name) : base(name)
        {
            _writeLogTask = WriteLogTask;
            _streams = new StreamsManager();
            _streams.AppendName = name;
        }
        /// <summary>
        /// Synchronized locks the instance, so two drains never run together; a newly started one
        /// waits for the current one.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private void WriteLogTask(object state)
        {
            bool queueNotEmpty = true;
            int itemsCount = 0;

            while (queueNotEmpty)
            {
                AppendLogEntry entry;
                lock (_logQueueLockObj)
                {
                    // A drain started behind another may find the queue already emptied.
                    if (_logEntries.Count == 0)
                    {
                        break;
                    }
                    entry = _logEntries.Dequeue();
                    queueNotEmpty = _logEntries.Count > 0;

                    itemsCount++;
                    if (!queueNotEmpty)
                    {
                        // Releases queue capacity left over from a burst once the queue is
                        // drained.
                        _logEntries.TrimExcess();
                    }
                }

                // Writing happens outside the lock so callers can keep queueing. An entry queued
                // after the last dequeue makes the count 1 again and starts a new drain, which
                // waits on the Synchronized lock.
                AppendLog(entry, _streams);
            }

            // Closes every writer after the batch, flushing buffered lines and releasing the
            // files.
            _streams.Clear();
        }

        private void AppendLog(AppendLogEntry entry, StreamsManager streams)
        {
            try
            {
                var levelName = s_logLevesNames[(int)entry.LogLevel];
                var writer = streams.OpenStream(entry.LogDateTime.Date);
                // Line format: "HH:mm:ss.fff LEVEL message".
                writer.Append(entry.LogDateTimeStr).Append(" ").Append(levelName).Append(" ").WriteLine(entry.LogString);

                if (_isDisposing)
                {
                    writer.Flush();
                }
            }
            catch (Exception ex)
            {
                // A failed entry is reported to Trace and the batch continues.
                System.Diagnostics.Trace.WriteLine(ex.ToString());
            }
        }
        protected override void OnDispose()
        {
            _isDisposing = true;
        }
        internal override void SetConfiguration(ProviderConfiguration configuration)
        {
            // Paths are updated before the new level takes effect in the base class.
            _streams.UpdateBasePath(configuration.LogPath, configuration.EnableYearInPath, configuration.Suffix);
            base.SetConfiguration(configuration);
        }

        internal override void OnLogAvailable(LoggingLevel logLevel, string str, ProviderConfiguration configuration)
        {
            bool queueingIsStarted = false;
            lock (_logQueueLockObj)
            {
                var appendLogEntry = new AppendLogEntry(logLevel, str);
                _logEntries.Enqueue(appendLogEntry);
                // Only the enqueue that finds the queue empty schedules a drain; later ones rely
                // on the running drain.
                queueingIsStarted = _logEntries.Count == 1;
            }

            if (queueingIsStarted)
            {
                System.Threading.ThreadPool.QueueUserWorkItem(_writeLogTask);
            }
        }
    }
}
