/*
 * Supplies converters that turn an input span into an output span for AdaptiveBuffer, plus
 * factories pairing them with buffers. Each converter's Measure gives the output length for an
 * input, and Write fills an output span and returns how many items it wrote, so an output sized by
 * Measure fits Write's result.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Text;

namespace WelsaLio.Buffers
{
	public static class Decoders
	{
		public static AdaptiveBuffer<byte, char, StringDecoder> CreateUtf8Decoder()
		{
			return new AdaptiveBuffer<byte, char, StringDecoder>(StringDecoder.UTF8Decoder, 1024);
		}

		public static AdaptiveBuffer<byte, byte, DummyDecoder> CreateBinaryDecoder()
		{
			return new AdaptiveBuffer<byte, byte, DummyDecoder>(DummyDecoder.Instance, 1024);
		}
	}
	
	
	/// <summary>
	/// Identity converter for raw bytes: the output length equals the input length and Write is a
	/// plain copy.
	/// </summary>
	public sealed class DummyDecoder : IBufferEncoder<byte, byte>
	{
		public DummyDecoder()
		{
		}

		public static readonly DummyDecoder Instance = new();

		[MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
		public int Measure(ReadOnlySpan<byte> input)
		{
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
	
	public sealed class StringDecoder : IBufferEncoder<byte, char>
	{
		private readonly Encoding _encoding;

		public StringDecoder(Encoding encoding)
		{
			_encoding = encoding;
		}

		public static readonly StringDecoder UTF8Decoder = new StringDecoder(Encoding.UTF8);

		/// <summary>
		/// Example: the UTF-8 bytes C3 A9 give one char, so Measure returns 1 and Write stores 'é'.
		/// A multi-byte sequence cut off at the end of input is replaced rather than held over,
		/// since these Encoding calls keep no state between calls.
		/// </summary>
		public int Measure(ReadOnlySpan<byte> input)
		{
			return _encoding.GetCharCount(input);
		}
		public int Write(ReadOnlySpan<byte> input, Span<char> output)
		{
			return _encoding.GetChars(input, output);
		}
	}
	
	/// <summary>
	/// Reverse direction of StringDecoder, turning chars into encoded bytes, with UTF8Encoder as a
	/// shared UTF-8 instance.
	/// </summary>
	public readonly struct StringEncoder : IBufferEncoder<char, byte> 
	{
		private readonly Encoding _encoding;

		public StringEncoder(Encoding encoding)
		{
			_encoding = encoding;
		}

		private static readonly StringEncoder _utf8Encoder = new (Encoding.UTF8);

		public int Measure(ReadOnlySpan<char> input)
		{
			return _encoding.GetByteCount(input);
		}

		public int Write(ReadOnlySpan<char> input, Span<byte> output)
		{
			return _encoding.GetBytes(input, output);
		}

		public static StringEncoder UTF8Encoder => _utf8Encoder;
	}
}
