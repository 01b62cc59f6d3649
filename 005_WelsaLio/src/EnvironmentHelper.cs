/*
 * Appends a directory to a PATH-style list, for the current process or for a ProcessStartInfo,
 * separating entries with ';' on Windows and ':' elsewhere. Both callers pass their current PATH
 * to the string overload, which does the joining.
 */
namespace WelsaLio;

using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;

public sealed class EnvironmentHelper
{
    public EnvironmentHelper()
    {
    }
    public static void AppendDirectoryToProcessPath(string directory)
    {
        var originalPath = Environment.GetEnvironmentVariable("PATH");
        var newPath = AppendDirectoryToPath(originalPath, directory);
        Environment.SetEnvironmentVariable("PATH", newPath);
    }

    public static void AppendDirectoryToPath(ProcessStartInfo startInfo, string directory)
    {
        if (startInfo == null)
            throw new ArgumentNullException(nameof(startInfo));
        string? path = null;
        // A start info without a PATH entry passes null, so the result is the directory alone.
        if (startInfo.EnvironmentVariables.ContainsKey("PATH"))
            path = startInfo.EnvironmentVariables["PATH"];
        startInfo.EnvironmentVariables["PATH"] = AppendDirectoryToPath(path, directory);
    }

    public static string AppendDirectoryToPath(string originalPath, string directory)
    {
        if (string.IsNullOrEmpty(directory))
        {
            // An empty directory also raises ArgumentNullException, not ArgumentException.
            throw new ArgumentNullException(nameof(directory));
        }

        var fileDelimiter = RuntimeInformation.IsOSPlatform(OSPlatform.Windows) ? ';' : ':';
        Path.GetFullPath(directory);

        if (string.IsNullOrEmpty(originalPath))
        {
            // No delimiter is added when there is nothing to append to.
            return directory;
        }

        // Avoids a doubled delimiter: on Windows, "C:\a;" plus "C:\b" gives "C:\a;C:\b".
        if (originalPath[originalPath.Length - 1] == fileDelimiter)
        {
            return originalPath + directory;
        }

        return $"{originalPath}{fileDelimiter}{directory}";
    }
}
