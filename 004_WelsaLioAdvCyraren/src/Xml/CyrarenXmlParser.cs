/*
 * Reads a Cyraren XML document into a header and a list of time entries kept inside the parser.
 * Parse finds the first header element, requires a payload element after it, and then collects
 * every following time element. Time entries accumulate across calls until Reset is called, and
 * Header throws until a header has been read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public sealed class CyrarenXmlParser
	{
		private readonly List<Time> _times = new List<Time>();
		private Header? _header;
		private static readonly XmlReaderSettings s_asyncReaderSettings = new XmlReaderSettings() {Async = true};
		private static readonly XmlReaderSettings s_syncReaderSettings = new XmlReaderSettings() {Async = false};

		public void Parse(string file)
		{
			using var reader = XmlReader.Create(file, s_syncReaderSettings);
			Parse(reader);
		}

		public void Parse(Stream stream)
		{
			using var reader = XmlReader.Create(stream, s_syncReaderSettings);
			Parse(reader);
		}

		public void Parse(XmlReader reader)
		{
			// ReadToFollowing searches in document order, so the header must come before the
			// payload, and every time element after the payload start tag is collected.
			var r = reader.ReadToFollowing("header");
			if (!r) throw new FormatException("Cannot find header");

			// The subtree reader confines the nested parse; disposing it leaves the outer reader
			// at the header's end tag.
			using (var subtree = reader.ReadSubtree())
			{
				_header = Header.Parse(subtree);
			}

			var foundPayload = reader.ReadToFollowing("payload");
			if (!foundPayload)
				throw new FormatException("Cannot find payload");

			while (reader.ReadToFollowing("time"))
			{
				using (var subtree = reader.ReadSubtree())
				{
					var time = Time.Parse(subtree);
					_times.Add(time);
				}
			}
		}

		public Header Header
		{
			get
			{
				// Throws before any successful Parse and after Reset.
				if (!_header.HasValue)
					throw new InvalidOperationException("No file has been read");
				return _header.Value;
			}
		}

		public void Reset()
		{
			_header = default;
			_times.Clear();
		}

		public IEnumerable<Time> EnumerateTimes()
		{
			// Returns the live list, so a later Reset or Parse changes what a held enumeration
			// sees.
			return _times;
		}
	}
}
