/*
 * Runs a WMI query on Win32_Process for processes with a given executable name and yields each
 * match as a read-only value holding its id, name and command line.
 */
using System.Collections.Generic;
using System.Management;

namespace WelsaLio.Wmi
{
    public struct WmiProcess
    {
        private string _processName;

        private string _commandLine;

        private uint _processId;

        public readonly string ProcessName => _processName;

        public readonly string CommandLine => _commandLine;

        public readonly uint ProcessId => _processId;

        public static IEnumerable<WmiProcess> QueryForCommandLine(string processName)
        {
            // Backslashes are doubled before quotes are escaped, so the backslash added to each
            // quote is not doubled again; O'Neil.exe becomes O\'Neil.exe inside the WQL literal.
            var escapedName = processName?.Replace("\\", "\\\\").Replace("'", "\\'");

            using var searcher = new ManagementObjectSearcher(
                "SELECT * FROM Win32_Process WHERE Name = '" + escapedName + "'");

            using var processes = searcher.Get();

            using var enumerator = processes.GetEnumerator();

            while (enumerator.MoveNext())
            {
                var process = enumerator.Current;

                // Matches are produced lazily, and the searcher and collection stay open until
                // enumeration ends or the caller disposes the iterator.
                yield return new()
                {
                    _processId = (uint)process["ProcessID"],
                    _processName = (string)process["Name"],
                    _commandLine = (string)process["CommandLine"],
                };
            }
        }
    }
}
