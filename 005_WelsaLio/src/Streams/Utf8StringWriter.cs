using System.Text;

namespace WelsaLio.Streams;

/// <summary>
/// A StringWriter that reports UTF-8, so XML written through it declares encoding="utf-8".
/// </summary>
public sealed class Utf8StringWriter : StringWriter
{
    public Utf8StringWriter(StringBuilder builder) : base(builder)
    {
    }

    public override Encoding Encoding => Encoding.UTF8;
}
