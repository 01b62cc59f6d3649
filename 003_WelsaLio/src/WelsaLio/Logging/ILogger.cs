/*
 * Defines logging severities from None to Verbose, and a logger contract with one method per
 * severity plus checks for the two most detailed levels.
 */
using System;

namespace WelsaLio.Logging
{
    /// <summary>
    /// Order matters: a message passes when its level is at most the configured one, so None (0)
    /// blocks everything.
    /// </summary>
    public enum LoggingLevel
    {
        None,
        Error,
        Warn,
        Info,
        Debug,
        Verbose,
    }

    public interface ILogger
    {
        void Error(string str);
        void Error(Exception ex, string str);
        void Warn(string str);
        void Info(string str);
        void Debug(string str);
        void Verbose(string str);
        bool IsVerboseEnabled();
        bool IsDebugEnabled();
    }
}
