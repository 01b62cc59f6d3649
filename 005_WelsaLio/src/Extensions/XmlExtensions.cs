/*
 * Extension methods that read, compare, find and write XML through XmlWriter, XmlReader and
 * XElement. Most writer helpers return the same writer so calls can be chained. Several overloads
 * forward to one another, such as the Guid and DateTime element writers that fall back to default
 * format strings. The reader helpers share one ordinal comparer for tag names, and some of them
 * throw if the reader is not on an element node.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Net;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;

namespace WelsaLio.Extensions
{
    public static partial class XmlExtensions
    {
        /// <summary>
        /// Ordinal comparison is case-sensitive and culture-independent, so "Item" and "item" count
        /// as different tags.
        /// </summary>
        static readonly StringComparer _TagComparer = StringComparer.Ordinal;

        public static StringComparer TagComparer => _TagComparer;

        /// <summary>
        /// Element(name) returns only the first matching child, so when there are duplicate
        /// children only the first is updated and the others are left as they are.
        /// </summary>
        public static void AddOrUpdateElement(this XElement parent, string name, string value)
        {
            var element = parent.Element(name);
            if (element == null)
            {
                parent.Add(new XElement(name, value));
            }
            else
            {
                element.Value = value;
            }
        }

        public static Xml.XmlElementScope CreateNewElementScope(this XmlWriter writer, string name)
        {
            return new Xml.XmlElementScope(writer, name);
        }

        public static Xml.XmlElementScopeRef CreateNewElementScopeRef(this XmlWriter writer, string name)
        {
            return new Xml.XmlElementScopeRef(writer, name, null);
        }

        public static Xml.XmlElementScopeRef CreateNewElementScopeRef(this XmlWriter writer, string name, string ns)
        {
            return new Xml.XmlElementScopeRef(writer, name, ns);
        }

        public static Xml.XmlElementScopeRef CreateNewElementScopeRef(this XmlWriter writer, string prefix, string name, string ns)
        {
            return new Xml.XmlElementScopeRef(writer, prefix, name, ns);
        }

        /// <summary>
        /// Returns the sign of an ordinal comparison of the reader's qualified Name, which includes
        /// any prefix, so "p:item" does not equal "item". It throws when the reader is on a
        /// non-element node such as text or an end tag, rather than comparing that node's name.
        /// </summary>
        public static int CompareElementName(this XmlReader element, string name)
        {
            if (!element.IsOnAnElement())
                throw new InvalidOperationException($"XmlReader.NodeType is not 'On an Element': {element.NodeType}");

            return TagComparer.Compare(element.Name, name);
        }


        public static bool ElementNameEquals(this XmlReader element, string name)
        {
            return element.CompareElementName(name) == 0;
        }

        /// <summary>
        /// If the prefix is not bound in scope, the prefix string itself is returned, so "x" with
        /// no xmlns:x declaration comes back as "x".
        /// </summary>
        public static string? GetNamespaceOfPrefixOrDefault(this System.Xml.Linq.XElement element, string prefix)
        {
            return element.GetNamespaceOfPrefix(prefix)?.NamespaceName ?? prefix;
        }

        /// <summary>
        /// Looks up the child by local name in the element's default namespace; with no default
        /// namespace that is XNamespace.None, whose empty name matches unqualified children.
        /// </summary>
        public static XElement? ElementNs(this XElement element, string localName)
        {
            var ns = element.GetDefaultNamespace();
            return element.Element(XName.Get(localName, ns.NamespaceName));
        }

        public static IEnumerable<XElement> ElementsNs(this XElement element, string localName)
        {
            var ns = element.GetDefaultNamespace();
            return element.Elements(XName.Get(localName, ns.NamespaceName));
        }

        public static bool IsOnAnElement(this XmlReader reader)
        {
            return reader.NodeType == XmlNodeType.Element;
        }

        /// <summary>
        /// Unlike ReachElement, this does not move if the reader already sits on an element with
        /// that exact name. Otherwise ReadToFollowing moves forward and returns false at end of
        /// input.
        /// </summary>
        public static bool ReadToNext(this XmlReader reader, string name)
        {
            if (reader.NodeType == XmlNodeType.Element && reader.Name == name)
                return true;
            return reader.ReadToFollowing(name);
        }

        /// <summary>
        /// 读取到下一个Element Node
        /// </summary>
        /// <returns>
        /// false: End of the file has been reached successfully.
        /// </returns>
        public static bool ReachElement(this XmlReader reader, string? name = null)
        {
            // Read is called before any check, so the current node is never matched even if it is
            // the wanted element; a reader positioned on <a> looking for "a" moves to the next
            // <a>.
            while (reader.Read())
            {
                if (reader.NodeType != XmlNodeType.Element)
                    continue;
                if (name != null)
                {
                    // Matches on the qualified Name with the ordinal comparer, so prefixes must
                    // match exactly.
                    if (!TagComparer.Equals(reader.Name, name))
                        continue;
                }
                return true;
            }
            return false;
        }

        public static XmlWriter WriteAttributeValue(this XmlWriter writer, string attributeName, int value)
        {
            writer.WriteStartAttribute(attributeName);
            writer.WriteValue(value);
            writer.WriteEndAttribute();
            return writer;
        }

        public static XmlWriter WriteAttributeValue(this XmlWriter writer, string attributeName, long value)
        {
            writer.WriteStartAttribute(attributeName);
            writer.WriteValue(value);
            writer.WriteEndAttribute();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, string value)
        {
            // Passing a null namespace lets the writer resolve the element's namespace from the
            // current scope.
            return writer.WriteElementValue(elementName, value, null);
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, string value, string? ns)
        {
            writer.WriteElementString(elementName, ns, value);
            return writer;
        }
        public static XmlWriter WriteElementValue(this XmlWriter writer, string prefix, string elementName, string value, string? ns)
        {
            writer.WriteElementString(prefix, elementName, ns, value);
            return writer;
        }
        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, int value)
        {
            writer.WriteStartElement(elementName);
            writer.WriteValue(value);
            writer.WriteEndElement();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, long value)
        {
            writer.WriteStartElement(elementName);
            writer.WriteValue(value);
            writer.WriteEndElement();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, float value)
        {
            writer.WriteStartElement(elementName);
            writer.WriteValue(value);
            writer.WriteEndElement();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, double value)
        {
            writer.WriteStartElement(elementName);
            writer.WriteValue(value);
            writer.WriteEndElement();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, Guid value)
        {
            // "D" writes 32 hex digits in hyphenated groups.
            return writer.WriteElementValue(elementName, value, "D");
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, Guid value, string format)
        {
            writer.WriteStartElement(elementName);
            writer.WriteValue(value, format);
            writer.WriteEndElement();
            return writer;
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, DateTime value)
        {
            // "O" is the round-trip format, which keeps the fractional seconds and the Kind
            // information.
            return writer.WriteElementValue(elementName, value, "O");
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, DateTime value, string format)
        {
            // Format hands back a disposable buffer and the number of characters it filled; only
            // the first length characters are valid, and the buffer is disposed once they have
            // been written.
            var datetimeString = value.Format(format, out var length);

            using (datetimeString)
            {
                writer.WriteStartElement(elementName);
                // WriteRaw writes the characters without escaping, so the formatted text must not
                // contain markup characters.
                writer.WriteRaw(datetimeString.GetInternalArray(), 0, length);
                writer.WriteEndElement();
            }
            return writer;
        }

        public static void WriteElementUrnUuid(this XmlWriter writer, string element, Guid guid)
        {
            writer.WriteStartElement(element);
            writer.WriteUrnUuid(guid);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Writes the literal "urn:uuid:" prefix as text, then the Guid value, inside whatever
        /// element is currently open.
        /// </summary>
        public static void WriteUrnUuid(this XmlWriter writer, Guid guid)
        {
            writer.WriteString("urn:uuid:");
            writer.WriteValue(guid, null);
        }

        public static XmlWriter WriteElementValue(this XmlWriter writer, string elementName, IPAddress value)
        {
            // A pooled 45-character buffer is filled by TryFormat, and only charsWritten
            // characters are copied out before the using block returns the buffer.
            using var stringBuffer = new DataPool<char>(45, false);
            var span = stringBuffer.Span;
            value.TryFormat(span, out var charsWritten);

            writer.WriteStartElement(elementName);
            writer.WriteRaw(stringBuffer.GetInternalArray(), 0, charsWritten);
            writer.WriteEndElement();

            return writer;
        }

        public static XmlWriter WriteRaw(this XmlWriter writer, DateTime value)
        {
            return writer.WriteRaw(value, "O");
        }

        /// <summary>
        /// Emits the formatted date as raw text into the current node without opening an element,
        /// so the caller must already have opened one.
        /// </summary>
        public static XmlWriter WriteRaw(this XmlWriter writer, DateTime value, string format)
        {
            var datetimeString = value.Format(format, out var length);

            using (datetimeString)
            {
                writer.WriteRaw(datetimeString.GetInternalArray(), 0, length);
            }
            return writer;
        }

        public static async Task WriteElementValueAsync(this XmlWriter writer, string elementName, int value)
        {
            // Empty prefix and namespace strings put the element in the default namespace in
            // scope.
            await writer.WriteStartElementAsync(string.Empty, elementName, string.Empty).ConfigureAwait(false);
            writer.WriteValue(value);
            await writer.WriteEndElementAsync().ConfigureAwait(false);
        }

        public static Task WriteElementValueAsync(this XmlWriter writer, string elementName, string value)
        {
            return writer.WriteElementStringAsync(string.Empty, elementName, string.Empty, value);
        }

        public static async Task WriteElementValueAsync(this XmlWriter writer, string elementName, long value)
        {
            await writer.WriteStartElementAsync(string.Empty, elementName, string.Empty).ConfigureAwait(false);
            writer.WriteValue(value);
            await writer.WriteEndElementAsync().ConfigureAwait(false);
        }
    }
}
