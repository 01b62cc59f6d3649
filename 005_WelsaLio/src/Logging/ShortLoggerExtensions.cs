/*
 * Shortens information, warning and error logging to one call each; Error takes the message before
 * the exception, the reverse of LogError's parameter order.
 */
using Microsoft.Extensions.Logging;

namespace WelsaLio.Logging;

/// <summary>
/// Short names for the Microsoft.Extensions.Logging log calls.
/// </summary>
public static class ShortLoggerExtensions
{
    public static void Info(this ILogger logger, string message) => logger.LogInformation(message);

    public static void Warn(this ILogger logger, string message) => logger.LogWarning(message);

    public static void Error(this ILogger logger, string message, Exception exception) => logger.LogError(exception, message);
}
