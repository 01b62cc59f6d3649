/*
 * Writes a Guid as a JSON string property in the given format and returns the writer for chaining.
 */
using System.Text.Json;

namespace WelsaLio.Extensions;

public static partial class JsonWriterExtensions
{
    public static Utf8JsonWriter WriteGuid(this Utf8JsonWriter writer, string propName, Guid value, string format)
    {
        writer.WriteString(propName, value.ToString(format));
        return writer;
    }
}
