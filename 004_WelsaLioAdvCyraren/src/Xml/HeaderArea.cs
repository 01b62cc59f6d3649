/*
 * Identifies the area a document describes, read from direct children of the header element. The
 * unique identifier and the id are required and must parse, or a FormatException is thrown. The
 * name is optional and is null when its tag is missing.
 */
using System;
using System.Xml.Linq;
#nullable enable

namespace WelsaLio.Adv.Cyraren.Xml
{
	public struct HeaderArea
	{
		private const string AreaGuidTag = "area_unique_identifier";
		private const string AreaIdTag = "area_id";
		private const string AreaNameTag = "area_name";
		public Guid Guid { get; private set; }
		public long Id { get; private set; }
		public string? Name { get; private set; }

		internal static HeaderArea Parse(XElement header)
		{
			// The GUID is checked first, so a header missing both required tags reports the GUID
			// tag.
			var areaGuid = ParseUniqueId(header);
			var areaId = ParseId(header);
			var areaName = header.Element(AreaNameTag)?.Value;

			return new HeaderArea
			{
				Guid = areaGuid,
				Id = areaId,
				Name = areaName,
			};
		}

		private static long ParseId(XElement header)
		{
			var idString = header.Element(AreaIdTag)?.Value;
			if (idString == null)
			{
				throw new FormatException($"Cannot find \"{AreaIdTag}\" tag");
			}

			// For example, "42" parses, while "4.2" or an empty tag fails with the message naming
			// the value.
			if (!long.TryParse(idString, out var id))
			{
				throw new FormatException($"\"{idString}\" is not a valid area id");
			}

			return id;
		}

		private static Guid ParseUniqueId(XElement header)
		{
			var guidString = header.Element(AreaGuidTag)?.Value;
			if (guidString == null)
			{
				throw new FormatException($"Cannot find \"{AreaGuidTag}\" tag");
			}

			// Guid.TryParse accepts the usual forms, with or without hyphens or braces.
			if (!Guid.TryParse(guidString, out var guid))
			{
				throw new FormatException($"\"{guidString}\" is not a valid area unique identifier");
			}

			return guid;
		}
	}
}
