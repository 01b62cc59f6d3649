using System;
using Microsoft.Extensions.Logging;

namespace WelsaLio.Logging;

/// <summary>
/// Class-aware logger
/// </summary>
public sealed class ClassAwareLogger : ILogger
{
    private readonly ILogger _logger;
    private readonly LoggingClass _logsClass;
    private readonly string _scopeName;
    private readonly bool _onlyDebugAndVerbose;
    private readonly Func<string, Exception?, string> _customizedFormatter;

    /// <summary>
    /// Creates one instance
    /// </summary>
    /// <param name="logger">
    /// The logger to be scoped (customized by this logger). <br/>
    /// This can not be null.
    /// </param>
    /// <param name="logsClass">
    /// One <see cref="LoggingClass"/> object which indicates the class for the logger. <br/>
    /// This can not be null.
    /// </param>
    /// <param name="onlyDebugAndVerbose">
    /// Indicates whether the logger should generate only debug and verbose logs. Normally this should be false.
    /// </param>
    /// <exception cref="ArgumentNullException">
    /// The argument <paramref name="logger"/> or <paramref name="logsClass"/> is null.
    /// </exception>
    public ClassAwareLogger(ILogger logger, LoggingClass logsClass, bool onlyDebugAndVerbose)
        : this(logger, logsClass, logsClass.Name, onlyDebugAndVerbose)
    {
    }

    /// <summary>
    /// Creates one instance
    /// </summary>
    /// <param name="logger">
    /// The logger to be scoped (customized by this logger). <br/>
    /// This can not be null.
    /// </param>
    /// <param name="logsClass">
    /// One <see cref="LoggingClass"/> object which indicates the class for the logger. <br/>
    /// This can not be null.
    /// </param>
    /// <param name="scopeName">
    /// The name the logger denoted. Empty or null are also acceptable.
    /// </param>
    /// <param name="onlyDebugAndVerbose">
    /// Indicates whether the logger should generate only debug and verbose logs. Normally this should be false.
    /// </param>
    /// <exception cref="ArgumentNullException">
    /// The argument <paramref name="logger"/> or <paramref name="logsClass"/> is null.
    /// </exception>
    public ClassAwareLogger(ILogger logger, LoggingClass logsClass, string scopeName, bool onlyDebugAndVerbose)
    {
        _logger = logger ?? throw new ArgumentNullException(nameof(logger));
        _logsClass = logsClass ?? throw new ArgumentNullException(nameof(logsClass));
        // May be null or empty. Log then skips both the class check and the prefix.
        _scopeName = scopeName;
        _onlyDebugAndVerbose = onlyDebugAndVerbose;
        // Bound once here, so each Log call reuses the same delegate instead of creating a new
        // one.
        _customizedFormatter = CustomizedFormatter;
    }

    /// <inheritdoc/>
    public IDisposable BeginScope<TState>(TState state) => _logger.BeginScope(state);

    /// <inheritdoc/>
    public bool IsEnabled(LogLevel logLevel)
    {
        if (!_logger.IsEnabled(logLevel))
        {
            return false;
        }

        var m = _logsClass.Enabled;
        // The inner logger must allow the level first. With onlyDebugAndVerbose set, Information
        // and above pass even when the class is disabled; otherwise the class switch decides. For
        // example, Warning with the flag set and Enabled false returns true.
        return (_onlyDebugAndVerbose && logLevel >= LogLevel.Information) || m;
    }

    /// <inheritdoc/>
    public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
    {
        // With no scope name the call goes straight through, so the class switch is not consulted.
        if (string.IsNullOrEmpty(_scopeName))
        {
            _logger.Log(logLevel, eventId, state, exception, formatter);
            return;
        }

        if (!IsEnabled(logLevel))
        {
            return;
        }

        // The exception text goes into the string and null is passed as the exception below, so
        // the inner logger cannot add it a second time.
        var s = LogFormatting.WithException(state, exception, formatter);
        _logger.Log(logLevel, eventId, s, null, _customizedFormatter);
    }

    /// <summary>
    /// For example, scope "Net" and message "up" give "[Net] - up".
    /// </summary>
    private string CustomizedFormatter(string s, Exception? _) => string.IsNullOrEmpty(_scopeName) ? s : $"[{_scopeName}] - {s}";
}
