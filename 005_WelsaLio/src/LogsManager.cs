/*
 * Deletes every file a LogFilesEnumerator yields, in two forms: an async one that reports through
 * an ILogger and a synchronous one that writes to Trace. Both join each yielded name to the
 * enumerator's BaseFolder, count the successful deletions, and move on when a single file fails. A
 * failure in the enumeration itself ends the run with one error message. Neither form rethrows, so
 * the caller learns nothing from the return about what was removed.
 */
using System.Diagnostics;
using System.IO;
using WelsaLio.Logging;
using Microsoft.Extensions.Logging;

namespace WelsaLio;

public static class LogsManager
{
    public static async Task DeleteLogsAsync(LogFilesEnumerator logFilesEnumerator, ILogger logger, CancellationToken token = default)
    {
        logger.Info($"Deleting logs from {logFilesEnumerator.BaseFolder}");
        int deletedCount = 0;
        try
        {
            // ConfigureAwait(false) lets the loop continue on any thread instead of resuming on
            // the caller's context.
            while (await logFilesEnumerator.MoveNextAsync().ConfigureAwait(false))
            {
                var fileName = logFilesEnumerator.Current;
                var fullPath = Path.Combine(logFilesEnumerator.BaseFolder, fileName);
                try
                {
                    logger.Info($"Deleting {fullPath}");
                    File.Delete(fullPath);
                    deletedCount++;
                }
                catch (Exception e)
                {
                    logger.Warn($"Unable to delete {fullPath}: {e.Message}");
                }
            }
            // This line runs only when enumeration finishes normally; if MoveNextAsync throws, the
            // count is never reported.
            logger.Info($"{deletedCount} log files deleted");
        }
        catch (Exception e)
        {
            logger.Error($"Unable to delete log files", e);
        }
    }

    public static void DeleteLogs(LogFilesEnumerator logFilesEnumerator)
    {
        int deletedCount = 0;
        try
        {
            Trace.WriteLine($"Deleting logs from {logFilesEnumerator.BaseFolder}");
            while (logFilesEnumerator.MoveNext())
            {
                var fileName = logFilesEnumerator.Current;
                var fullPath = Path.Combine(logFilesEnumerator.BaseFolder, fileName);
                try
                {
                    File.Delete(fullPath);
                    deletedCount++;
                }
                catch (Exception e)
                {
                    Trace.WriteLine($"Unable to delete {fullPath}: {e.Message}");
                }
            }
            Trace.WriteLine($"{deletedCount} log files deleted");
        }
        catch (Exception e)
        {
            Trace.WriteLine($"Unable to delete log files\n{e.ToString()}");
        }
    }
}
