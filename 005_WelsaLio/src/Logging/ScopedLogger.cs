using System;
using Microsoft.Extensions.Logging;

namespace WelsaLio.Logging
{
    /// <summary>
    /// 로깅 시 해당 <see cref="ILogger"/> 인스턴스를 범위로 구분합니다.
    /// </summary>
    public sealed class ScopedLogger : ILogger
    {
        private readonly ILogger m_logger;
        private readonly string m_scope;
        private readonly bool m_enclose;
        private readonly Func<string, Exception?, string> m_formatter;

        /// <summary>
        /// <see cref="ScopedLogger"/> 인스턴스를 초기화합니다.
        /// </summary>
        /// <param name="logger">실질적으로 로깅을 담당할 로거입니다.</param>
        /// <param name="scope">범위</param>
        public ScopedLogger(ILogger logger, string scope) : this(logger, scope, true)
        {
        }

        /// <summary>
        /// <see cref="ScopedLogger"/> 인스턴스를 초기화합니다.
        /// </summary>
        /// <param name="logger">실질적으로 로깅을 담당할 로거입니다.</param>
        /// <param name="scope">범위</param>
        /// <param name="enclose"><paramref name="scope"/>를 감싸서 구분해야 하는지의 여부</param>
        public ScopedLogger(ILogger logger, string scope, bool enclose)
        {
            m_logger = logger;
            m_scope = scope;
            m_enclose = enclose;
            // Cached once so each Log call passes the same delegate instead of converting the
            // method group again.
            m_formatter = Wow;
        }

        /// <inheritdoc />
        public IDisposable BeginScope<TState>(TState state) => m_logger.BeginScope(state);

        /// <inheritdoc />
        public bool IsEnabled(LogLevel logLevel) => m_logger.IsEnabled(logLevel);

        /// <inheritdoc />
        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state,
            Exception? exception, Func<TState, Exception?, string> formatter)
        {
            // The text is built here. The inner logger receives a null exception, so anything
            // about the exception must already be in message.
            string message = LogFormatting.WithException(state, exception, formatter);
            m_logger.Log(logLevel, eventId, message, null, m_formatter);
        }

        /// <summary>
        /// For scope "Net" and text "hi", the result is "[ScopedLogger / Net] hi" when enclosed,
        /// otherwise "Net :: hi".
        /// </summary>
        private string Wow(string s, Exception? _) =>
            m_enclose
                ? $"[{nameof(ScopedLogger)} / {m_scope}] {s}"
                : $"{m_scope} :: {s}";
    }
}
