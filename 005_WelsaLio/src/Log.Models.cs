/*
 * Holds one immutable log entry: level, message and source come from the caller, and the timestamp
 * is read from CachedCurrentTime.Now at construction.
 */
using System;

using Microsoft.Extensions.Logging;

namespace WelsaLio;
internal readonly struct LogMessageModel
{
    private readonly DateTime _t;
    private readonly LogLevel _lv;
    private readonly string _msg;
    private readonly string _source;
    /// <summary>
    /// An instance made with default skips this constructor, so it reports DateTime.MinValue, the
    /// zero log level and null strings.
    /// </summary>
    internal LogMessageModel(LogLevel level, string message, string source)
    {
        _lv = level;
        _msg = message;
        _source = source;
        _t = CachedCurrentTime.Now;
    }
    internal DateTime GetLogTime()
    {
        return _t;
    }
    internal LogLevel GetLogLevel()
    {
        return _lv;
    }
    internal string GetMessage()
    {
        return _msg;
    }
    internal string GetSource()
    {
        return _source;
    }
}

