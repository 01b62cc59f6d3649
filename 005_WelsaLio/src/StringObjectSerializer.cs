/*
 * Stores strings in a FASTER object log as a 4-byte little-endian byte count followed by the bytes
 * in the encoding given to the constructor. BeginSerialize or BeginDeserialize must set the stream
 * before Serialize or Deserialize, and the End calls clear it again. Both directions borrow a
 * temporary buffer from the shared pool.
 */
using System.Buffers;
using System.Text;

using FASTER.core;

using WelsaLio.Streams;

namespace WelsaLio;

public class StringObjectSerializer : IObjectSerializer<string>
{
    private Stream _stream;
    private readonly Encoding _encoding;
    public StringObjectSerializer(Encoding encoding)
    {
        _encoding = encoding;
    }

    public void BeginDeserialize(Stream stream)
    {
        _stream = stream;
    }

    public void BeginSerialize(Stream stream)
    {
        _stream = stream;
    }

    public void Deserialize(out string obj)
    {
        int length = _stream.ReadInt32LittleEndian();
        byte[] bytes = ArrayPool<byte>.Shared.Rent(length);
        try
        {
            // A rented array can be longer than requested, so only the first length bytes are read
            // and decoded.
            Span<byte> span = bytes.AsSpan(0, length);
            _stream.LoopRead(span);

            obj = _encoding.GetString(span);

        }
        finally
        {
            ArrayPool<byte>.Shared.Return(bytes);
        }
    }

    public void EndDeserialize()
    {
        _stream = null;
    }

    public void EndSerialize()
    {
        _stream = null;
    }

    public void Serialize(ref string obj)
    {
        // The prefix is the encoded byte count, not the character count: "é" in UTF-8 writes 2
        // followed by two bytes.
        int length = _encoding.GetByteCount(obj);
        byte[] bytes = ArrayPool<byte>.Shared.Rent(length);
        try
        {

            Span<byte> span = bytes.AsSpan(0, length);
            _encoding.GetBytes(obj.AsSpan(), span);

            _stream.WriteInt32LittleEndian(length);
            _stream.Write(span);
        }
        finally
        {
            ArrayPool<byte>.Shared.Return(bytes);
        }
    }
}
