/*
 * Utf8Message exposes the decoded characters held by its AdaptiveBuffer as read-only memory and
 * hands the buffer to NoBoxDisposeAndForget on Dispose. Utf8StringObjectSerializer is a
 * StringObjectSerializer fixed to UTF-8.
 */
using System;
using System.Runtime.CompilerServices;
using WelsaLio.Extensions;
using WelsaLio.Buffers;
using System.Text;

namespace WelsaLio
{
    public struct Utf8Message : IDisposable
    {
        AdaptiveBuffer<byte, char, StringDecoder> buffer;

        /// <summary>
        /// Internal, so only code in this assembly can wrap a buffer in a message.
        /// </summary>
        internal Utf8Message(AdaptiveBuffer<byte, char, StringDecoder> buffer)
        {
            this.buffer = buffer;
        }

        public readonly ReadOnlyMemory<char> Data => buffer.Decoded;

        public void Dispose()
        {
            buffer.NoBoxDisposeAndForget();
        }
    }

    public sealed class Utf8StringObjectSerializer : StringObjectSerializer
    {
        public Utf8StringObjectSerializer() : base(Encoding.UTF8)
        {
        }
    }
}
