/*
 * Sends a StringBuilder's text over a UdpClient as one datagram without building an intermediate
 * string. The text is encoded twice with fresh encoders over the builder's chunks: first only to
 * count bytes, then into a pooled array of that size. That array is sent and returned to the pool
 * in a finally block. The synchronous and asynchronous paths share these helpers and default to
 * UTF-8.
 */
using System;
using System.Buffers;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Microsoft.IO;
using System.Runtime.CompilerServices;

namespace WelsaLio.Extensions;

public static class UdpExtensions
{
    /// <summary>
    /// Encodes into a throwaway 256-byte scratch buffer only to sum bytesUsed. It loops until every
    /// char is consumed and, when flushing, until the encoder reports nothing pending.
    /// </summary>
    private static int CountBytes(Encoder encoder, ReadOnlySpan<char> chars, bool flush)
    {
        Span<byte> scratch = stackalloc byte[256];
        var total = 0;
        bool completed;
        do
        {
            encoder.Convert(chars, scratch, flush, out var charsUsed, out var bytesUsed, out completed);
            total += bytesUsed;
            chars = chars[charsUsed..];
        } while (!chars.IsEmpty || (flush && !completed));
        return total;
    }

    /// <summary>
    /// One encoder walks all chunks, so a surrogate pair split between two chunks is counted as
    /// the copy encodes it.
    /// </summary>
    private static int CountBytes(StringBuilder message, Encoding encoding)
    {
        var encoder = encoding.GetEncoder();
        var byteCount = 0;
        foreach (var chunk in message.GetChunks())
        {
            byteCount += CountBytes(encoder, chunk.Span, false);
        }
        return byteCount + CountBytes(encoder, ReadOnlySpan<char>.Empty, true);
    }

    /// <summary>
    /// Writes into the first count bytes, so count must equal the CountBytes result, since the
    /// encoder throws when its destination is too short. Carrying one encoder across chunks and
    /// flushing at the end mirrors the counting pass.
    /// </summary>
    private static void CopyTo(StringBuilder sb, byte[] bytes, int count, Encoding encoding)
    {
        var span = bytes.AsSpan(0, count);
        var wholeSpan = span;
        var encoder = encoding.GetEncoder();
        foreach (var chunk in sb.GetChunks())
        {
            var span2 = chunk.Span;
            var len = encoder.GetBytes(span2, wholeSpan, false);
            wholeSpan = wholeSpan[len..];
        }
        encoder.GetBytes(ReadOnlySpan<char>.Empty, wholeSpan, true);
    }
    
    private static int SendCore(UdpClient client, StringBuilder message, Encoding encoding)
    {
        ArgumentNullException.ThrowIfNull(client);
        ArgumentNullException.ThrowIfNull(message);
        ArgumentNullException.ThrowIfNull(encoding);

        var byteCount = CountBytes(message, encoding);
        // Rent may return a larger array, so byteCount, not bytes.Length, limits both the copy and
        // the send.
        var bytes = ArrayPool<byte>.Shared.Rent(byteCount);
        try
        {
            CopyTo(message, bytes, byteCount, encoding);
            return client.Send(bytes, byteCount);
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(bytes, false);
        }
    }

    private static async Task<int> SendCoreAsync(UdpClient client, StringBuilder message, Encoding encoding)
    {
        ArgumentNullException.ThrowIfNull(client);
        ArgumentNullException.ThrowIfNull(message);
        ArgumentNullException.ThrowIfNull(encoding);

        var byteCount = CountBytes(message, encoding);
        var bytes = ArrayPool<byte>.Shared.Rent(byteCount);
        try
        {
            CopyTo(message, bytes, byteCount, encoding);
            // The finally runs only after the awaited send finishes, so the pooled array is not
            // returned while still in use.
            return await client.SendAsync(bytes, byteCount).ConfigureAwait(false);
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(bytes, false);
        }
    }

    /// <summary>
    /// The byte count returned by the send is discarded in this overload.
    /// </summary>
    public static void Send(this UdpClient client, StringBuilder message)
        => Send(client, message, Encoding.UTF8);

    public static int Send(this UdpClient client, StringBuilder message, Encoding encoding)
        => SendCore(client, message, encoding);

    public static Task<int> SendAsync(this UdpClient client, StringBuilder message)
        => SendAsync(client, message, Encoding.UTF8);

    public static Task<int> SendAsync(this UdpClient client, StringBuilder message, Encoding encoding)
        => SendCoreAsync(client, message, encoding);
}
