using System;
using System.Text.Json;

namespace WelsaLio.Extensions;

public static class JsonReaderExtensions
{
    /// <summary>
    /// Advances at least once, then past any comments, leaving the reader on the next real token or
    /// at the end.
    /// </summary>
    private static Utf8JsonReader SkipComments(ref Utf8JsonReader reader)
    {
        bool r;

        do
        {
            r = reader.Read();
        } while (r && reader.TokenType == JsonTokenType.Comment);

        return reader;
    }

    public static void ReadToEnd(this ref Utf8JsonReader reader)
    {
        while (reader.Read())
        {
        }
    }

    public static bool IsValue(this JsonTokenType token)
        => token == JsonTokenType.Null ||
            token == JsonTokenType.String ||
            token == JsonTokenType.Number ||
            token == JsonTokenType.True ||
            token == JsonTokenType.False;

    /// <summary>
    /// Searches forward from the current token at any depth, so a match inside a nested object also
    /// counts.
    /// </summary>
    public static bool ReadToProperty(this ref Utf8JsonReader reader, ReadOnlySpan<char> propName)
    {
        while (true)
        {
            if (!ReadToToken(ref reader, JsonTokenType.PropertyName))
                return false;
            if (reader.ValueTextEquals(propName)) return true;
            // Steps off the property name, since the reader still sits on it and ReadToToken would
            // return at once.
            reader.Read();
        }
    }

    public static bool ReadToProperty(this ref Utf8JsonReader reader, ReadOnlySpan<byte> utf8PropName)
    {
        while (true)
        {
            if (!ReadToToken(ref reader, JsonTokenType.PropertyName))
                return false;
            if (reader.ValueTextEquals(utf8PropName)) return true;
            reader.Read();
        }
    }

    public static bool ReadToToken(this ref Utf8JsonReader reader, JsonTokenType token)
        => ReadToToken(ref reader, token, -1);
    
    /// <summary>
    /// A depth of -1 matches at any depth; otherwise the token must be at exactly that depth.
    /// </summary>
    public static bool ReadToToken(this ref Utf8JsonReader reader, JsonTokenType token, int depth)
    {
        var r = true;

        // Returns true without reading if the reader already sits on a matching token.
        while (r && ((reader.TokenType != token) || (depth >= 0 && reader.CurrentDepth != depth)))
            r = reader.Read();
        return r;
    }

    /// <summary>
    /// Returns false for an object or array value as well as when the reader is not on a property
    /// name.
    /// </summary>
    public static bool ReadToValue(this ref Utf8JsonReader reader)
    {
        if (reader.TokenType != JsonTokenType.PropertyName) return false;

        bool r;

        do
        {
            r = reader.Read();
        } while (r && reader.TokenType == JsonTokenType.Comment);

        return IsValue(reader.TokenType);
    }

    public static bool ReadToArray(this ref Utf8JsonReader reader, ReadOnlySpan<char> propertyName)
    {
        var prop = ReadToProperty(ref reader, propertyName);

        if (!prop) return false;

        SkipComments(ref reader);

        var ret = reader.TokenType == JsonTokenType.StartArray;
        return ret;
    }

    /// <summary>
    /// On a StartArray the search looks one level deeper, for an element object, not a sibling.
    /// </summary>
    public static bool ReadToObject(ref this Utf8JsonReader reader)
    {
        if (reader.TokenType == JsonTokenType.StartObject) return true;

        var dep = reader.CurrentDepth;

        if (reader.TokenType == JsonTokenType.StartArray) dep++;

        bool object_;
        do
        {
            var r = reader.Read();

            if (!r) return false;
            // Leaving the starting container means no object was found within it.
            if (reader.CurrentDepth < dep) return false;

            object_ = reader.TokenType == JsonTokenType.StartObject && reader.CurrentDepth == dep;
        } while (!object_);

        return object_;
    }

    public static void ReadToObjectEnd(ref this Utf8JsonReader reader)
    {
        if (reader.TokenType == JsonTokenType.EndObject) return;

        // Only the EndObject at the starting depth counts, so closing tokens of nested objects are
        // skipped.
        var dep = reader.CurrentDepth;

        bool r;
        do
        {
            r = reader.Read();

            if (!r) return;
            if (reader.CurrentDepth < dep) return;
        } while (reader.TokenType != JsonTokenType.EndObject || reader.CurrentDepth != dep);
    }
}
