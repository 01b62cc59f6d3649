/*
 * Exception for job object failures that, when built from a message alone, captures the calling
 * thread's last Win32 error and appends its text and code to the message.
 */
using System;

namespace WelsaLio.WinApi
{
public sealed class JobObjectException : Exception
{
    /// <summary>
    /// Call this directly after the failing Win32 call, because the parameterless Win32Exception
    /// reads the last error when it is constructed.
    /// </summary>
    public JobObjectException(string message) : this(message, new System.ComponentModel.Win32Exception()) { }
    public JobObjectException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        : base(info, context)
    {
    }
    public JobObjectException(string message, Exception innerException) : base(message, innerException)
    {
    }

    public JobObjectException(string message, System.ComponentModel.Win32Exception w32Exception) : this(Format(message, w32Exception), innerException: w32Exception)
    {
    }

    private static string Format(string message, System.ComponentModel.Win32Exception w32Ex)
    {
        if (w32Ex is null) throw new ArgumentNullException(nameof(w32Ex));
        // An error code of 0 leaves the message unchanged; otherwise code 5 yields "message (text,
        // Win32 error 5)".
        return w32Ex.NativeErrorCode == 0 ? message : $"{message} ({w32Ex.Message}, Win32 error {w32Ex.NativeErrorCode})";
    }
}

}
