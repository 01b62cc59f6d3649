using System.Threading.Tasks;
using System.Xml;

namespace WelsaLio.Xml
{
    /// <summary>
    /// A structure that should be used with the <c>using</c> statement to represent an XML element scope.
    /// </summary>
    public readonly struct XmlElementScope : System.IDisposable
    {
        /// <summary>
        /// The underlying XML writer.
        /// </summary>
        private readonly XmlWriter _writer;

        /// <summary>
        /// Initializes a new instance of the <see cref="XmlElementScope"/> structure.
        /// </summary>
        /// <param name="writer">The underlying XML writer.</param>
        /// <param name="elementName">The XML element name.</param>
        internal XmlElementScope(XmlWriter writer, string elementName)
        {
            _writer = writer;
            // The start tag is written in the constructor, so disposing a default instance throws
            // because its writer is null.
            _writer.WriteStartElement(elementName);
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            // Closes the innermost open element, which is the one opened in the constructor only
            // if nested scopes were disposed first.
            _writer.WriteEndElement();
        }
    }

    /// <summary>
    /// A structure that should be used with the <c>await using</c> statement to represent an XML element scope.
    /// </summary>
    public readonly struct XmlElementScopeAsync : System.IAsyncDisposable
    {
        /// <summary>
        /// The underlying XML writer.
        /// </summary>
        private readonly XmlWriter _writer;

        /// <summary>
        /// Initializes a new instance of the <see cref="XmlElementScopeAsync"/> structure.
        /// </summary>
        /// <param name="writer">The underlying XML writer.</param>
        private XmlElementScopeAsync(XmlWriter writer)
        {
            _writer = writer;
        }

        /// <summary>
        /// Creates a new XML element scope.
        /// </summary>
        /// <param name="writer">The underlying XML writer.</param>
        /// <param name="elementName">The XML element name.</param>
        /// <returns>An instance of the <see cref="XmlElementScopeAsync"/> structure.</returns>
        public static async Task<XmlElementScopeAsync> CreateAsync(XmlWriter writer, string elementName)
        {
            // Empty prefix and namespace match the synchronous WriteStartElement(name) overload;
            // the writer is used off the captured context.
            await writer.WriteStartElementAsync(string.Empty, elementName, string.Empty).ConfigureAwait(continueOnCapturedContext: false);

            // The scope exists only after the start tag is written, so DisposeAsync never closes
            // an element that failed to open.
            return new(
                writer: writer);
        }

        /// <inheritdoc/>
        public async ValueTask DisposeAsync()
        {
            // Closes whichever element is innermost on the writer, so scopes must be disposed in
            // reverse order of creation.
            await _writer.WriteEndElementAsync().ConfigureAwait(continueOnCapturedContext: false);
        }
    }

    /// <summary>
    /// A structure that should be used with the <c>using</c> statement to represent an XML element scope.
    /// </summary>
    public readonly ref struct XmlElementScopeRef
    {
        /// <summary>
        /// The underlying XML writer.
        /// </summary>
        private readonly XmlWriter _writer;

        /// <summary>
        /// Initializes a new instance of the <see cref="XmlElementScopeRef"/> structure.
        /// </summary>
        /// <param name="writer">The underlying XML writer.</param>
        /// <param name="elementName">The XML element name.</param>
        /// <param name="namespaceUri">The XML namespace URI, if not <see langword="null"/>.</param>
        internal XmlElementScopeRef(XmlWriter writer, string elementName, string? namespaceUri = null)
            : this(writer, null, elementName, namespaceUri)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="XmlElementScopeRef"/> structure.
        /// </summary>
        /// <param name="writer">The underlying XML writer.</param>
        /// <param name="prefix">The XML namespace prefix, if not <see langword="null"/> or empty.</param>
        /// <param name="localName">The XML element name.</param>
        /// <param name="namespaceUri">The XML namespace URI, if not <see langword="null"/>.</param>
        internal XmlElementScopeRef(XmlWriter writer, string? prefix, string localName, string? namespaceUri = null)
        {
            _writer = writer;

            // A null or empty prefix falls back to the overload that takes no prefix, and the
            // writer then resolves or declares a prefix for the namespace.
            if (!string.IsNullOrEmpty(prefix))
            {
                _writer.WriteStartElement(prefix, localName, namespaceUri);
            }
            else
            {
                _writer.WriteStartElement(localName, namespaceUri);
            }
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            // As a ref struct this scope stays on the stack and cannot cross an await, so it fits
            // only synchronous writing.
            _writer.WriteEndElement();
        }
    }
}
