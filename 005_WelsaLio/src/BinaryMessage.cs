/*
 * Exposes the decoded bytes of a pass-through AdaptiveBuffer as read-only memory and releases that
 * buffer when disposed.
 */
using System;
using WelsaLio.Buffers;
using WelsaLio.Extensions;

namespace WelsaLio
{
	public struct BinaryMessage : IDisposable
	{
		public readonly ReadOnlyMemory<byte> Data => _adaptiveBuffer.Decoded;

		internal BinaryMessage(AdaptiveBuffer<byte, byte, DummyDecoder> source)
		{
			_adaptiveBuffer = source;
		}

		private AdaptiveBuffer<byte, byte, DummyDecoder> _adaptiveBuffer;
		
		public void Dispose()
		{
			_adaptiveBuffer.NoBoxDisposeAndForget();
		}
	}
}
