/*
 * Lists log files dated strictly before a start date, found under a base folder of numeric year
 * subfolders, optionally each with a subfolder named after this machine, holding files named by a
 * yyyyMMdd number. The same filter runs through two lazily created iterators. MoveNext drives a
 * synchronous one over Directory calls, and MoveNextAsync drives an asynchronous one over the
 * async directory and file enumerators. Each iterator is built on its first move call and kept in
 * its own field, and Current reads whichever exists. After each machine subfolder is scanned, a
 * helper checks whether that folder is empty and logs about it.
 */
using System.Runtime.CompilerServices;
using WelsaLio.FileSystem;
using WelsaLio.Logging;
using Microsoft.Extensions.Logging;

namespace WelsaLio;

public sealed class PastLogFilesEnumerator : LogFilesEnumerator
{
    /// <summary>
    /// Set only when AppendComputerName is true; otherwise it stays null, so path building skips
    /// the machine subfolder.
    /// </summary>
    private readonly string? _computerName;
    /// <summary>
    /// Created on the first MoveNext call; Dispose and Reset act only on this one.
    /// </summary>
    private IEnumerator<string>? _syncEnumerator;
    private readonly ILogger? _logger;
    /// <summary>
    /// Created on the first MoveNextAsync call; DisposeAsync acts only on this one.
    /// </summary>
    private IAsyncEnumerator<string>? _asyncEnumerator;
    private readonly DateTime _startDate;
    private readonly bool _appendComputerName;
    private readonly string _extension;

    public PastLogFilesEnumerator(string baseFolder, DateTime startDate, bool appendComputerName, string extension, ILogger? logger)
        : base(baseFolder)
    {
        // The extension must also begin with a dot because it is appended to "*" to form the
        // search pattern, so ".log" gives "*.log".
        if (string.IsNullOrEmpty(extension))
            throw new ArgumentNullException(nameof(extension));
        if (!extension.StartsWith("."))
            throw new ArgumentException("extension should start with '.'", nameof(extension));

        _startDate = startDate;
        _appendComputerName = appendComputerName;
        _extension = extension;

        if (AppendComputerName)
            _computerName = Environment.MachineName;
        _logger = logger;
    }

    public DateTime StartDate => _startDate;

    public bool AppendComputerName => _appendComputerName;

    public string Extension => _extension;

    #region LogFilesEnumerator Impl

    public override void Dispose()
    {
        _syncEnumerator?.Dispose();
    }

    /// <summary>
    /// No directory is touched until the first call, and later calls continue the same sequence.
    /// </summary>
    public override bool MoveNext()
    {
        if (_syncEnumerator == null)
            _syncEnumerator = EnumerateFiles(BaseFolder, StartDate, AppendComputerName).GetEnumerator();
        return _syncEnumerator.MoveNext();
    }

    public override void Reset()
    {
        _syncEnumerator?.Reset();
    }

    /// <summary>
    /// If both the sync and async moves were used, the async enumerator's value is returned.
    /// </summary>
    public override string Current
    {
        get
        {
            if (_asyncEnumerator != null)
                return _asyncEnumerator.Current;
            if (_syncEnumerator != null)
                return _syncEnumerator.Current;
            throw new InvalidOperationException("Enumerator not started");
        }
    }

    public override ValueTask DisposeAsync()
    {
        if (_asyncEnumerator != null)
            return _asyncEnumerator.DisposeAsync();
        return ValueTask.CompletedTask;
    }

    /// <summary>
    /// Starts the async iterator with the default token, so no cancellation reaches the directory
    /// and file enumerators.
    /// </summary>
    public override ValueTask<bool> MoveNextAsync()
    {
        if (_asyncEnumerator == null)
            _asyncEnumerator = EnumerateFilesAsync(default).GetAsyncEnumerator();

        return _asyncEnumerator.MoveNextAsync();
    }

    #endregion

    /// <summary>
    /// Opens an enumeration of the directory's entries and logs an info message if the first
    /// MoveNext finds none. Any exception, such as a missing directory, is caught and logged as a
    /// warning rather than thrown.
    /// </summary>
    private static void TryEnumerateFiles(string dir, ILogger logger)
    {
        try
        {
            var enumerateFileSystemEntries = Directory.EnumerateFileSystemEntries(dir);
            using var filesEnum = enumerateFileSystemEntries.GetEnumerator();
            if (!filesEnum.MoveNext())
                logger.Info("Empty directory detected: " + dir + ", deleting it");
        }
        catch (Exception ex)
        {
            logger.Warn("Unable to delete: " + dir + ", skipping", ex);
        }
    }

    private IEnumerable<string> EnumerateFiles(string basePath, DateTime startDate, bool appendComputer)
    {
        // Only year folders whose name parses as an integer no greater than the start date's year
        // are scanned.
        foreach (var year in Directory.EnumerateDirectories(basePath, "*", SearchOption.TopDirectoryOnly))
        {
            if (TryParseDirectoryName(year, out var yearVal) && yearVal <= startDate.Year)
            {
                var directory = year;
                if (appendComputer && !string.IsNullOrEmpty(_computerName))
                    directory = Path.Combine(directory, _computerName);

                // A missing target folder skips the year, but with machine subfolders the helper
                // still runs and logs its exception.
                if (!Directory.Exists(directory))
                {
                    if (appendComputer)
                        TryEnumerateFiles(directory, _logger!);
                    continue;
                }

                foreach (var month in Directory.EnumerateFiles(directory, "*" + Extension,
                             SearchOption.TopDirectoryOnly))
                {
                    if (TryParseFileName(month, out var yyyyMMdd))
                    {
                        // Splits the number digit-wise: 20210807 gives day 7, month 8 and year
                        // 2021.
                        var dayVal = yyyyMMdd % 100;
                        var monthVal = (yyyyMMdd / 100) % 100;
                        var yearVal2 = (yyyyMMdd / 10000);
                        DateTime date;
                        // Impossible dates such as 20211340 (month 13), or short names like 807
                        // (year 0), make the constructor throw, and the file is skipped.
                        try
                        {
                            date = new DateTime(yearVal2, monthVal, dayVal);
                        }
                        catch (Exception)
                        {
                            continue;
                        }

                        // The comparison is strict and includes startDate's time of day, so a file
                        // dated on a midnight start date is excluded.
                        if (date < startDate)
                            yield return month;
                    }
                }

                // Runs only after every file of this folder has been yielded, so it happens only
                // if the consumer keeps moving.
                if (appendComputer)
                    TryEnumerateFiles(directory, _logger!);
            }
        }
    }

    private async IAsyncEnumerable<string> EnumerateFilesAsync(
        [EnumeratorCancellation] CancellationToken cancellationToken)
    {
        await using var directories =
            new AsyncDirectoryEnumerator(BaseFolder, "*", SearchOption.TopDirectoryOnly, cancellationToken);

        await foreach (var dir in directories)
        {
            // Only load integer directories
            // for example "2021"
            if (!TryParseDirectoryName(dir.AsSpan(), out var year) || year > StartDate.Year)
                continue;

            var directory = dir;
            if (AppendComputerName && !string.IsNullOrEmpty(_computerName))
                directory = Path.Combine(directory, _computerName!);

            await using var files = new AsyncFileEnumerator(directory, "*" + Extension,
                SearchOption.TopDirectoryOnly, cancellationToken);

            await foreach (var file in files)
            {
                // We only return files before "startDate"
                // for example: "20210807"
                if (!TryParseFileName(file.AsSpan(), out var fileValue))
                    continue;

                var fileDay = (fileValue) % 100;
                var fileMonth = (fileValue / 100) % 100;
                var fileYear = (fileValue / 10000);
                DateTime result;
                try
                {
                    result = new DateTime(fileYear, fileMonth, fileDay);
                }
                catch (Exception)
                {
                    continue;
                }

                // Same strict cut-off as the synchronous path: files on or after StartDate are
                // dropped.
                if (result >= StartDate)
                    continue;

                yield return file;
            }

            // Same emptiness check as the synchronous path, after the folder's files are
            // exhausted.
            if (AppendComputerName)
                TryEnumerateFiles(directory, _logger!);
        }
    }

    /// <summary>
    /// Parses only the last path segment, so a full path ending in "2021" yields 2021.
    /// </summary>
    private static bool TryParseDirectoryName(ReadOnlySpan<char> name, out int nameValue)
    {
        var filename = Path.GetFileName(name);
        return int.TryParse(filename, out nameValue);
    }

    /// <summary>
    /// Strips the folder and the extension first, so "2021/20210807.log" yields 20210807.
    /// </summary>
    private static bool TryParseFileName(ReadOnlySpan<char> name, out int directoryValue)
    {
        var filename = Path.GetFileNameWithoutExtension(name);
        return int.TryParse(filename, out directoryValue);
    }
}
