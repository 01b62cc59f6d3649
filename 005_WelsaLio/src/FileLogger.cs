/*
 * An ILogger that drops messages below the configured level or when BaseDir is empty. It prefixes
 * the message with any string scopes in brackets and hands the result as a LogEntry to the shared
 * FileLogProcessor for writing.
 */
using System;
using System.Text;
using WelsaLio.Pooling.Pools;
using Microsoft.Extensions.Logging;

internal sealed class FileLogger : ILogger
{
    private readonly FileLogProcessor _processor;
    private readonly IExternalScopeProvider _scopeProvider;
    private readonly string _category;
    private readonly WelsaLio.Logging.FileLoggerConfiguration _configuration;

    public FileLogger(string category, WelsaLio.Logging.FileLoggerConfiguration configuration, FileLogProcessor processor, IExternalScopeProvider scopeProvider)
    {
        _category = category;
        _configuration = configuration;
        _processor = processor;
        _scopeProvider = scopeProvider;
    }

    public IDisposable BeginScope<TState>(TState state)
    {
        return _scopeProvider.Push(state);
    }

    public bool IsEnabled(LogLevel logLevel)
    {
        // Compares the enum's numeric values. With a configured level of Warning (3), Error (4)
        // passes and Information (2) does not.
        return (int)logLevel >= (int)_configuration.LogLevel;
    }

    public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
    {
        if (!IsEnabled(logLevel))
        {
            return;
        }

        string baseDir = _configuration.BaseDir;
        if (string.IsNullOrEmpty(baseDir))
        {
            return;
        }

        string message = WelsaLio.Logging.LogFormatting.WithException<TState>(state, exception, formatter);
        StringBuilder builder = StringBuilderPool.Get();
        try
        {
            // The static lambda gets the builder as state instead of capturing it, and scopes that
            // are not strings are skipped. Example: scopes "req" and "user" turn message "done"
            // into "[req] [user] done".
            _scopeProvider.ForEachScope<StringBuilder>(static (scope, scopeBuilder) =>
            {
                if (scope is string text)
                {
                    if (scopeBuilder.Length > 0)
                    {
                        scopeBuilder.Append(' ');
                    }

                    scopeBuilder.Append('[').Append(text).Append(']');
                }
            }, builder);

            if (builder.Length > 0)
            {
                builder.Append(' ').Append(message);
                message = builder.ToString();
            }

            LogEntry entry = new LogEntry(logLevel, message, _category);
            _processor.Enqueue(in entry);
        }
        finally
        {
            // The pooled builder goes back to the pool in finally, so a failing scope walk or
            // enqueue does not keep it out of the pool.
            StringBuilderPool.Return(builder);
        }
    }
}
