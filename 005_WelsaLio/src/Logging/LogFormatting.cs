using System;

namespace WelsaLio.Logging;

/// <summary>
/// Contains the helper member(s) for log formatting
/// </summary>
public static class LogFormatting
{
    /// <summary>
    /// Extracts the default messages in the logging, and attach (if any) exception information.
    /// </summary>
    public static string WithException<TState>(TState state, Exception? exception, Func<TState, Exception?, string> formatter)
    {
        var s = formatter(state, exception);
        // Adds the exception's ToString on its own line, which includes its type, message and
        // stack trace.
        if (exception is not null)
            s = s + Environment.NewLine + exception;

        return s;
    }
}
