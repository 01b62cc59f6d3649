/*
 * Writes the process log to one new file per run, named by timestamp, under /var/log on Linux and
 * the common application data folder elsewhere. Initialize opens the stream, Info, Warn and Error
 * add lines through WriteLog, and Dispose closes the stream. If opening fails, every later call is
 * silently dropped.
 */
using System;
using System.Runtime.CompilerServices;
using System.IO;
using System.Text;
using System.Runtime.InteropServices;

namespace ZelosDb
{
    public static class Logger
    {
        private static StreamWriter logStream;

        private static StreamWriter GetExecutionLogFile()
        {
            string logFileFolder;
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Linux))
            {
                logFileFolder = Path.Combine("/var/log", "WeldaRix", "ZelosDbCmd");
            }
            else
            {
                logFileFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WeldaRix", "ZelosDbCmd");
            }
            // The name includes ten-thousandths of a second, so runs started close together get
            // separate files instead of FileMode.Create overwriting one.
            string logFile = Path.Combine(logFileFolder, DateTime.Now.ToString("yyyyMMdd-HHmmss-ffff") + ".txt");
            Directory.CreateDirectory(logFileFolder);
            // FileShare.Read lets other processes read the log while it is open, and AutoFlush
            // pushes each line to the file at once.
            return new StreamWriter(new FileStream(logFile, FileMode.Create, FileAccess.Write, FileShare.Read), Encoding.UTF8) { AutoFlush = true };
        }

        /// <summary>
        /// Synchronized on a static method locks on the Logger type, so concurrent callers never
        /// interleave lines.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private static void WriteLog(DateTime timeStamp, string level, string message)
        {
            if (logStream == null) return;
            logStream.WriteLine($"{timeStamp.ToString("HH:mm:ss.ffff")} [{level}] {message}");
        }

        public static void Initialize()
        {
            try
            {
                logStream = GetExecutionLogFile();
            }
            catch (Exception)
            {
                logStream = null; //Ignoring errors.
            }
        }

        public static void Dispose()
        {
            try { if (logStream != null) logStream.Dispose(); }
            catch (Exception) { };
            logStream = null;
        }

        public static void Info(string message)
        {
            WriteLog(DateTime.Now, "INFO", message);
        }

        public static void Warn(string message)
        {
            WriteLog(DateTime.Now, "WARN", message);
        }

        public static void Error(string message)
        {
            WriteLog(DateTime.Now, "ERROR", message);
        }
    }

}
