/*
 * Extension helpers: TryDispose disposes an object, skipping null and ignoring any exception
 * thrown by Dispose. Append writes a string to a StreamWriter and returns the writer, so writes
 * can be chained.
 */
using System;
using System.IO;
using WelsaLio.Logging.Providers;

namespace WelsaLio.Logging
{
    internal static class Utilities
    {
        internal static void TryDispose<T>(this T disposable) where T : IDisposable
        {
            if (disposable == null)
            {
                return;
            }

            try
            {
                disposable.Dispose();
            }
            catch (Exception)
            {
            }
        }

        internal static StreamWriter Append(this StreamWriter stream, string s)
        {
            stream.Write(s);
            // Returning the writer lets the call ending the chain use WriteLine.
            return stream;
        }
    }
}
