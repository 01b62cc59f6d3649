/*
 * Drops calls below the configured level or with no base directory. Otherwise it formats the
 * message together with its exception and prefixes any string scopes. The result goes as a
 * LogRecord to the provider's queue. Scopes are collected in a pooled StringBuilder, which is
 * returned in finally even if enqueueing throws.
 */
using WelsaLio.Logging;
using WelsaLio.Pooling;
using Microsoft.Extensions.Logging;

// ReSharper disable once CheckNamespace

namespace WelsaLio.Imports.Microsoft.Extensions.Logging;
/// <summary>
///     A logger that hands its messages to a <see cref="FileLoggerProvider" /> for batched writing.
/// </summary>
internal sealed class FileLogger : ILogger
{
    public FileLogger(string categoryName, FileLoggerConfiguration config, FileLoggerProvider provider,
                      IExternalScopeProvider scopeProvider)
    {
        mCategoryName = categoryName;
        mConfig = config;
        mProvider = provider;
        mScopeProvider = scopeProvider;
    }

    public IDisposable BeginScope<TState>(TState state) => mScopeProvider.Push(state);

    /// <summary>
    /// Compares numeric enum values, so a configured Warning passes Warning, Error and Critical but
    /// drops Information.
    /// </summary>
    public bool IsEnabled(LogLevel logLevel) => (int)logLevel >= (int)mConfig.LogLevel;

    public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception,
                            Func<TState, Exception, string> formatter)
    {
        if (!IsEnabled(logLevel))
        {
            return;
        }

        var baseDir = mConfig.BaseDir;
        // With no base directory nothing is queued; the provider checks the same setting again
        // before writing.
        if (string.IsNullOrEmpty(baseDir))
        {
            return;
        }

        var message = LogFormatting.WithException(state, exception, formatter);
        var builder = Pools.StringBuilderPool.Get();
        try
        {
            // string scopes are written as "[scope]" ahead of the message
            mScopeProvider.ForEachScope((scope, sb) =>
                                        {
                                            // Scopes that are not strings are skipped.
                                            if (scope is string scopeText)
                                            {
                                                if (sb.Length > 0)
                                                {
                                                    sb.Append(' ');
                                                }

                                                sb.Append('[').Append(scopeText).Append(']');
                                            }
                                        }, builder);

            // A prefix is added only when a string scope exists; for example, scopes "a" and "b"
            // with message "m" give "[a] [b] m".
            if (builder.Length > 0)
            {
                builder.Append(' ').Append(message);
                message = builder.ToString();
            }

            var record = new LogRecord(logLevel, message, mCategoryName);
            mProvider.Enqueue(in record);
        }
        finally
        {
            Pools.StringBuilderPool.Return(builder);
        }
    }

    private readonly FileLoggerProvider mProvider;
    private readonly IExternalScopeProvider mScopeProvider;
    private readonly string mCategoryName;
    private readonly FileLoggerConfiguration mConfig;
} // class FileLogger
