/*
 * Adds Utf8JsonWriter helpers that write guids, dates and IP addresses as string properties, and
 * serialize an exception tree into the writer's current object. Exceptions are written
 * recursively: a nested InnerException becomes an inner_exception object and each
 * AggregateException child an element of inner_exceptions, with the depth counter raised by one
 * per level. Every public method returns the same writer so calls can be chained.
 */
using System;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Text.Json;
using WelsaLio.Tasks;

namespace WelsaLio.Extensions;

public static partial class JsonWriterExtensions
{
    private static Utf8JsonWriter WriteExceptionProperties
        (this Utf8JsonWriter w, Exception x, int d)
    {
        // Recursion stops at depth 5: that level writes only a placeholder property, so a deep or
        // cyclic exception chain stays bounded.
        if (d == 5)
        {
            w.WriteString("argument_name", "<unreadable>");
            return w;
        }

        w.WriteString("exception_message", x.Message);
        w.WriteString("exception_type", x.GetType().ToString());
        w.WriteString("exception_stack", x.StackTrace);
        w.WriteNumber("exception_hresult", x.HResult);
        w.WriteString("exception_help", x.HelpLink);

        if (x.Data.Count > 0)
        {
            w.WriteStartArray("exception_data");

            // Each Data entry becomes its own one-property object, keys and values written via
            // ToString, e.g. Data {"id": 7} gives [{"id":"7"}].
            foreach (var k in x.Data)
            {
                w.WriteStartObject();
                w.WriteString(((DictionaryEntry)k).Key.ToString(), ((DictionaryEntry)k).Value.ToString());
                w.WriteEndObject();
            }

            w.WriteEndArray();
        }

        if (x.InnerException != null)
        {
            w.WriteStartObject("inner_exception");
            // The object is opened here first, so the nested call only adds its properties to it.
            WriteExceptionProperties(w, x.InnerException, d + 1);
            w.WriteEndObject();
        }

        if (x is AggregateException aex)
        {
            w.WriteStartArray("inner_exceptions");

            foreach (var k in aex.InnerExceptions)
            {
                w.WriteStartObject();
                WriteExceptionProperties(w, k, d + 1);
                w.WriteEndObject();
            }

            w.WriteEndArray();
        }

        return w;
    }
    
    public static Utf8JsonWriter WriteGuid(this Utf8JsonWriter writer, string propName, Guid value)
        => WriteGuid(writer, propName, value, "D");

    public static Utf8JsonWriter WriteDate(this Utf8JsonWriter writer, string propName, DateTime value)
        => WriteDate(writer, propName, value, "o");

    public static Utf8JsonWriter WriteDate(this Utf8JsonWriter writer, string propName, DateTime value, string format)
    {
        // Format fills a disposable buffer and reports the used length; only that prefix is
        // written, and the buffer is disposed even when writing throws.
        var d = value.Format(format, out var len);
        try
        {
            writer.WriteString(propName, d.Span[..len]);
            return writer;
        }
        finally
        {
            d.Dispose();
        }
    }

    public static Utf8JsonWriter WriteIPAddress(this Utf8JsonWriter writer, string propName, IPAddress value)
    {
        Span<char> data = stackalloc char[45];

        // Only the d characters reported as written are passed to the writer.
        var b = value.TryFormat(data, out var d);

        writer.WriteString(propName, data[..d]);

        return writer;
    }

    public static Utf8JsonWriter WriteExceptionValue(this Utf8JsonWriter writer, Exception ex)
        => WriteExceptionProperties(writer, ex, 0);
}
