/*
 * Typed readers for child elements of an XElement. The shared private helper finds the child by
 * tag and checks that it has text. Each public method then parses that text into a date, integer,
 * boolean or float, and throws a FormatException with the tag name when the child is missing,
 * empty or cannot be parsed.
 */
using System;
using System.Collections.Immutable;
using System.Globalization;
using System.Xml.Linq;

namespace WelsaLio.Extensions
{
    public static class XmlExtensionsNet40
    {
        /// <summary>
        /// T is used only to name the target type in error messages. A null, empty or whitespace
        /// tag raises ArgumentNullException, and a missing child or empty text raises
        /// FormatException. Text made only of whitespace passes this check and is left to the
        /// caller's parse to reject.
        /// </summary>
        private static string ReadElementValue<T>(XElement parent, string tag)
        {
            if (parent == null)
                throw new ArgumentNullException(nameof(parent));
            if (String.IsNullOrWhiteSpace(tag))
                throw new ArgumentNullException(nameof(tag));

            var element = parent.Element(tag);
            if (element == null)
                throw new FormatException($"Unable to parse `{typeof(T).Name}` due to missing value `{tag}` in XElement `{parent.Name}`.");
            var value = element.Value;
            if (String.IsNullOrEmpty(value))
                throw new FormatException($"Unable to parse `{typeof(T).Name}` due to empty value `{tag}` in XElement `{parent.Name}`.");
            return value;
        }
        public static DateTime ReadDateTime(this System.Xml.Linq.XElement parent, string tag, string format)
        {
            var value = ReadElementValue<DateTime>(parent, tag);
            // A null provider means the current culture is used, and the text must match the given
            // format exactly.
            if (!DateTime.TryParseExact(value, format, null, DateTimeStyles.None, out var result))
                throw new FormatException($"Unable to parse `{value}` in format `{format}` for field `{tag}`.");
            return result;
        }

        public static long ReadLong(this System.Xml.Linq.XElement parent, string tag)
        {
            var value = ReadElementValue<long>(parent, tag);
            // Parses with the current culture and default integer style, so surrounding whitespace
            // and a leading sign are accepted but group separators are not.
            if (!long.TryParse(value, out var result))
                throw new FormatException($"Unable to parse `{value}` as Int64 for field `{tag}`.");
            return result;
        }
        public static int ReadInt(this System.Xml.Linq.XElement parent, string tag)
        {
            var value = ReadElementValue<int>(parent, tag);
            if (!int.TryParse(value, out var result))
                throw new FormatException($"Unable to parse `{value}` as Int32 for field `{tag}`.");
            return result;
        }
        public static bool ReadBool(this System.Xml.Linq.XElement parent, string tag)
        {
            var value = ReadElementValue<bool>(parent, tag);
            // Accepts "True" or "False" in any letter case; XML-style "1" or "0" fails.
            if (!bool.TryParse(value, out var result))
                throw new FormatException($"Unable to parse `{value}` as Boolean for field `{tag}`.");
            return result;
        }
        public static float ReadFloat(this System.Xml.Linq.XElement parent, string tag)
        {
            var value = ReadElementValue<float>(parent, tag);
            // The invariant culture makes "." the decimal separator on every machine, and the
            // Float style allows exponents but not thousands separators.
            if (!float.TryParse(value, System.Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, out var result))
                throw new FormatException($"Unable to parse `{value}` as Float for field `{tag}`.");
            return result;
        }
    }
}
