/*
 * Synchronous stream consumer that parses a response body into the given CyrarenXmlParser,
 * clearing earlier results first. It reports the length given at construction instead of counting
 * the bytes read.
 */
using System;
using System.IO;
using WelsaLio.Streams;
#nullable enable

namespace WelsaLio.Adv.Cyraren.Xml
{
	public readonly struct CyrarenXmlSynchronousStreamConsumer : ISynchronousStreamConsumer<long> {
		private readonly CyrarenXmlParser _parser;
		private readonly long _contentLength;

		public CyrarenXmlSynchronousStreamConsumer(
			CyrarenXmlParser parser,
			long contentLength
		) {
			_parser = parser ?? throw new ArgumentNullException(nameof(parser));
			_contentLength = contentLength;
		}

		public long Consume(Stream stream)
		{
			_parser.Reset();
			_parser.Parse(stream);
			// For example, a consumer built with an unknown length of -1 returns -1.
			return _contentLength;
		}
	}
}
