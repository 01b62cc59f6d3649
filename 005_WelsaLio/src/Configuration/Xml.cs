/*
 * Builds a dictionary from an element's leaf children, keyed by local name, with each text value
 * passed through a caller-supplied converter.
 */
using System;
using System.Collections.Generic;
// ReSharper disable UnusedMember.Global
using System.Xml.Linq;

namespace WelsaLio.Configuration
{
    public sealed class Xml
    {
        public static Dictionary<string, T> ReadKeyValuesList<T>(XElement element, TryConverter<string, T> converter)
        {
            if (element is null)
                throw new ArgumentNullException(nameof(element));

            if (converter is null)
                throw new ArgumentNullException(nameof(converter));

            // Returns null, not an empty dictionary, when there are no child elements.
            if (!element.HasElements)
                return null;

            var dic = new Dictionary<string, T>();
            foreach (var node in element.Elements())
            {
                if (node.HasElements)
                    continue;

                var key = node.Name.LocalName;
                var value = node.Value;
                // Values the converter rejects are dropped, and a repeated local name makes Add
                // throw.
                if (converter(value, out var outValue))
                    dic.Add(key, outValue);
            }

            return dic;
        }
    }
}
