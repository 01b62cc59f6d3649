/*
 * Strings are written to a stream and read back as a little-endian 32-bit byte count followed by
 * the string's bytes in the encoding passed to the constructor. Begin stores the stream that the
 * following Serialize or Deserialize calls use, and End clears it, so those calls must come
 * between the two. Each call encodes or decodes through a buffer rented from the shared array pool
 * and returned in finally.
 */
using WelsaLio.Streams;
using System;
using System.Buffers;
using System.IO;
using System.Text;

namespace WelsaLio
{
    public class StringObjectSerializer : FASTER.core.IObjectSerializer<string>
    {
        private Stream stream;
        private readonly Encoding encoding;

        public StringObjectSerializer(Encoding encoding)
        {
            this.encoding = encoding;
        }

        public void BeginDeserialize(Stream stream)
        {
            this.stream = stream;
        }

        public void BeginSerialize(Stream stream)
        {
            this.stream = stream;
        }

        public void Deserialize(out string obj)
        {
            int length = stream.ReadInt32LittleEndian();
            // Rent may return a larger array, so only the first length bytes are filled and
            // decoded.
            byte[] buffer = ArrayPool<byte>.Shared.Rent(length);
            try
            {
                Span<byte> span = buffer.AsSpan(0, length);
                stream.LoopRead(span);
                obj = encoding.GetString(span);
            }
            finally
            {
                ArrayPool<byte>.Shared.Return(buffer);
            }
        }

        public void EndDeserialize()
        {
            stream = null;
        }

        public void EndSerialize()
        {
            stream = null;
        }

        public void Serialize(ref string obj)
        {
            // The prefix counts encoded bytes, not chars: "né" in UTF-8 gives 3.
            int length = encoding.GetByteCount(obj);
            byte[] buffer = ArrayPool<byte>.Shared.Rent(length);
            try
            {
                Span<byte> span = buffer.AsSpan(0, length);

                encoding.GetBytes(obj.AsSpan(), span);

                stream.WriteInt32LittleEndian(length);
                stream.Write(span);
            }
            finally
            {
                ArrayPool<byte>.Shared.Return(buffer);
            }
        }
    }
}
