using System.Xml;

namespace WelsaLio.Extensions
{
    public static partial class XmlExtensions
    {
        /// <summary>
        /// Writes the guid as text in the given format ("D" when null or empty).
        /// </summary>
        public static void WriteValue(this XmlWriter writer, Guid value, string format)
        {
            writer.WriteString(value.ToString(format));
        }
    }
}
