using System;

namespace WelsaLio.Logging;
public static class LogFormatting {
  /// <summary>
  /// Appends an exception message to log line, if the exception is not null.
  /// </summary>
  public static string WithException<TState>(this TState id, Exception? exception, Func<TState, Exception?, string> formatter) {
    // Appends " EXCEPTION", the message, then the stack trace, which is empty for an exception
    // that was never thrown.
    if (exception is not null) {
      return $"{formatter(id, exception)} EXCEPTION {exception.Message} {exception.StackTrace}";
    }
    return formatter(id, exception);
  }
}
