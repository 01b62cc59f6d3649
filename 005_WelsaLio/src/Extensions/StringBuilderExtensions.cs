/*
 * Extension methods on StringBuilder that append text wrapped in an enclose character with
 * embedded occurrences doubled, format Guid and float values through stack buffers, compare the
 * builder's content with a string, and wrap the builder in an XmlWriter. The enclose overloads all
 * end in the three-string version, which escapes only the region it just appended. The comparison
 * methods check null and length before passing index ranges to one shared character loop.
 */
using Microsoft.Extensions.ObjectPool;
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Encodings.Web;
using System.Xml;
using WelsaLio.Streams;

namespace WelsaLio.Extensions;

public static class StringBuilderExtensions
{
    /// <summary>
    /// Holds the one-character string and its doubled form ready-made, so escaping a cached enclose
    /// character allocates neither.
    /// </summary>
    private sealed record EncloseItem(char Enclose)
    {
        public readonly string EncloseStr = Enclose.ToString();
        public readonly string EncloseEscapeStr = new(Enclose, 2);
    }

    private static readonly EncloseItem[] Encloses = [new ('\"')];
    
    /// <summary>
    /// CloseOutput means disposing the returned XmlWriter also disposes the writer it wraps.
    /// </summary>
    private static readonly XmlWriterSettings XmlWriterSettings = new()
    {
        Indent = false,
        Encoding = Encoding.UTF8,
        CloseOutput = true,
        Async = false
    };
    
    private static EncloseItem? TrivialEscapeChar(char c)
    {
        for (var i = 0; i < Encloses.Length; i++)
        {
            var item = Encloses[i];
            if (item.Enclose == c)
            {
                return item;
            }
        }
        return null;
    }
    
    /// <summary>
    /// Doubles each occurrence of the enclose character within start..start+count, so a"b becomes
    /// a""b. Characters not found in Encloses build both strings on each call.
    /// </summary>
    private static void Escape(StringBuilder builder, char enclose, int start, int count)
    {
        string enclose_from, enclose_to;
        var enc = TrivialEscapeChar(enclose);
        if (enc is not null)
        {
            enclose_from = enc.EncloseStr;
            enclose_to = enc.EncloseEscapeStr;
        }
        else
        {
            enclose_from = enclose.ToString();
            enclose_to = new string(enclose, 2);
        }
        builder.Replace(enclose_from, enclose_to, start, count);
    }

    /// <summary>
    /// Compares count characters of sb from index with value from start. When ig is set, both sides
    /// are uppercased with the invariant culture. There are no bounds checks here.
    /// </summary>
    private static bool RegionEquals(StringBuilder sb, int index, string value, int start, int count, bool ig)
    {
        if (ig)
        {
            for (var i = 0; i < count; i++)
            {
                if (char.ToUpperInvariant(sb[i + index]) != char.ToUpperInvariant(value[i + start]))
                {
                    return false;
                }
            }
        }
        else
        {
            for (var i = 0; i < count; i++)
            {
                if (sb[i + index] != value[i + start])
                {
                    return false;
                }
            }
        }
        return true;
    }
    
    public static StringBuilder AppendEnclose(this StringBuilder builder, char enclose, string str)
        => AppendEnclose(builder, enclose, str, null);
    
    public static StringBuilder AppendEnclose(this StringBuilder builder, char enclose, string str1, string? str2)
        => AppendEnclose(builder, enclose, str1, str2, null);
    
    /// <summary>
    /// Null parts append nothing. Escaping starts after the opening enclose, so that character is
    /// not doubled. With enclose '"', "a\"b" and "c", the appended text is "a""bc" including the
    /// outer quotes.
    /// </summary>
    public static StringBuilder AppendEnclose(this StringBuilder builder, char enclose, string str1, string? str2, string? str3)
    {
        builder.Append(enclose);
        var start = builder.Length;
        builder.Append(str1).Append(str2).Append(str3);
        var length = builder.Length - start;
        if (length > 0)
        {
            Escape(builder, enclose, start, length);
        }
        builder.Append(enclose);
        return builder;
    }
    
    public static StringBuilder AppendDoubleQuoteEnclose(this StringBuilder builder, string str)
        => AppendDoubleQuoteEnclose(builder, str, null);
    
    public static StringBuilder AppendDoubleQuoteEnclose(this StringBuilder builder, string str1, string? str2)
        => AppendEnclose(builder, '\"', str1, str2);

    public static StringBuilder Append(this StringBuilder builder, StringView str)
    {
        return builder.Append((ReadOnlySpan<char>)str);
    }
    
    public static XmlWriter CreateUtf8XmlWriter(this StringBuilder builder)
        => XmlWriter.Create(new Utf8StringWriter(builder), XmlWriterSettings);

    /// <summary>
    /// A null or empty format falls back to "D". The stack buffer is sized from
    /// GuidsExt.GetFormatLength, and the whole buffer is appended after formatting.
    /// </summary>
    public static StringBuilder Append(this StringBuilder builder, Guid value, string format)
    {
        if (string.IsNullOrEmpty(format))
        {
            format = "D";
        }
        var f = GuidsExt.GetFormatLength(format);
        Span<char> str = stackalloc char[f.Length];
        var _ = value.TryFormat(str, out var _, format.AsSpan());
        builder.Append(str);
        return builder;
    }
    
    /// <summary>
    /// A 128-char stack buffer avoids allocating a string. If the text doesn't fit, TryFormat
    /// returns false and ToString supplies it instead.
    /// </summary>
    public static StringBuilder Append(this StringBuilder builder, float value, string? format)
    {
        Span<char> span = stackalloc char[128];
        var s = value.TryFormat(span, out var n, format);
        if (s)
        {
            builder.Append(span[..n]);
        }
        else
        {
            builder.Append(value.ToString(format));
        }
        return builder;
    }

    /// <summary>
    /// Null never matches. A length mismatch fails before any character is read, and two empty
    /// values compare equal.
    /// </summary>
    public static bool SequenceEquals(this StringBuilder stringBuilder, string str, bool ignoreCase)
    {
        if (str is null)
        {
            return false;
        }
        if (str.Length != stringBuilder.Length)
        {
            return false;
        }
        return RegionEquals(stringBuilder, 0, str, 0, str.Length, ignoreCase);
    }
    
    /// <summary>
    /// An empty str always matches because the compare loop runs zero times. A str longer than the
    /// builder is rejected first, so indexing stays in range.
    /// </summary>
    public static bool StartsWith(this StringBuilder stringBuilder, string str, bool ignoreCase)
    {
        if (str is null)
        {
            return false;
        }
        if (str.Length > stringBuilder.Length)
        {
            return false;
        }
        return RegionEquals(stringBuilder, 0, str, 0, str.Length, ignoreCase);
    }
}
