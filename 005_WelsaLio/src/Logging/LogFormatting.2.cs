/*
 * Builds a log message by running the caller's formatter, then appends the exception's text on a
 * new line when an exception is given.
 */
using System;

namespace WelsaLio.Logging
{
    public static class LogFormatting
    {
        #region Logging Extensions

        public static string WithException<TState>(TState state, Exception exception, Func<TState, Exception, string> formatter)
        {
            string log = formatter(state, exception);
            if (exception != null)
                log += Environment.NewLine + exception;
            return log;
        }

        #endregion
    }
}
