/*
 * Material of a time entry: its id, file name and title (empty when missing), its duration, and
 * its download URI.
 */
using System;
using System.Xml.Linq;
using WelsaLio.Extensions;

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct TimeMaterial
	{
		public long Id { get; private set; }
		public string Filename { get; private set; }
		public string Title { get; private set; }
		public TimeSpan Duration { get; private set; }
		public Uri DownloadUri { get; private set; }

		internal static TimeMaterial Parse(XElement parent)
		{
			var id = parent.ReadLong("material_id");
			var filename = parent.Element("material_filename")?.Value ?? "";
			var title = parent.Element("material_title")?.Value ?? "";
			// material_duration is in milliseconds; for example, 30000 becomes a 30-second
			// Duration.
			var durationMs = parent.ReadLong("material_duration");
			var downloadUri = ReadUri(parent, "download_url");
			return new TimeMaterial()
			{
				Id = id,
				Filename = filename,
				Title = title,
				Duration = TimeSpan.FromMilliseconds(durationMs),
				DownloadUri = downloadUri,
			};
		}

		/// <summary>
		/// The URL is required. RelativeOrAbsolute keeps a relative value relative, and
		/// CyrarenWebResource later resolves such a value against CyrarenUrl.
		/// </summary>
		private static Uri ReadUri(XElement parent, string tag)
		{
			var urlText = parent.Element(tag)?.Value ?? "";
			if (string.IsNullOrEmpty(urlText))
				throw new FormatException($"Empty or non existend tag \"{tag}\" in parent \"{parent.Name}\"");
			if (!Uri.TryCreate(urlText, UriKind.RelativeOrAbsolute, out var uri))
			{
				throw new FormatException($"String \"{urlText}\" is not a valid url");
			}

			return uri;
		}
	}
}
