/*
 * Supplies the conversion strategies used by AdaptiveBuffer, plus two factories for ready-made
 * buffers. Each IBufferEncoder pairs Measure, which reports how many output elements an input
 * needs, with Write, which fills an output span and returns how many it wrote. DummyDecoder passes
 * bytes through unchanged, while StringDecoder and StringEncoder convert between bytes and chars
 * with a chosen text encoding.
 */
namespace WelsaLio.Buffers
{
    using System;
    using System.Buffers;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Text;

    public static class Decoders
    {
        /// <summary>
        /// Creates an AdaptiveBuffer that decodes UTF-8 bytes into characters.
        /// </summary>
        public static AdaptiveBuffer<byte, char, StringDecoder> CreateUtf8Decoder()
        {
            return new(StringDecoder.UTF8Decoder, 1024);
        }

        public static AdaptiveBuffer<byte, byte, DummyDecoder> CreateBinaryDecoder()
        {
            return new(DummyDecoder.Instance, 1024);
        }
    }

    public sealed class DummyDecoder: IBufferEncoder<byte, byte>
    {
        public static readonly DummyDecoder Instance = new();

        [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
        public int Measure(ReadOnlySpan<byte> input)
        {
            // Output length always equals input length, since Write copies byte for byte.
            return input.Length;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
        public int Write(ReadOnlySpan<byte> input, Span<byte> output)
        {
            // CopyTo throws if output is shorter than input, so output must be at least
            // Measure(input) long.
            input.CopyTo(output);
            return input.Length;
        }
    }
    
    public sealed class StringDecoder: IBufferEncoder<byte, char>
    {
        public StringDecoder(Encoding encoding)
        {
            textEncoding = encoding;
        }


        public static readonly StringDecoder UTF8Decoder = new(Encoding.UTF8);
        

        private readonly Encoding textEncoding;

        public int Measure(ReadOnlySpan<byte> input)
        {
            // Counts chars, not bytes: the two-byte UTF-8 form of é measures as 1.
            return textEncoding.GetCharCount(input);
        }

        public int Write(ReadOnlySpan<byte> input, Span<char> output)
        {
            return textEncoding.GetChars(input, output);
        }
    }

    public readonly struct StringEncoder: IBufferEncoder<char, byte>
    {
        public StringEncoder(Encoding encoding)
        {
            textEncoding = encoding;
        }


        private readonly Encoding textEncoding;


        public int Measure(ReadOnlySpan<char> input)
        {
            return textEncoding.GetByteCount(input);
        }

        public int Write(ReadOnlySpan<char> input, Span<byte> output)
        {
            return textEncoding.GetBytes(input, output);
        }

        private static readonly StringEncoder utf8Encoder = new(Encoding.UTF8);

        public static StringEncoder UTF8Encoder => utf8Encoder;
    }
}
