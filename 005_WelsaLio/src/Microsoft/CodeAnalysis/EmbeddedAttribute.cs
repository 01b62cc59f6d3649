/*
 * Declares an empty internal sealed attribute class with no members.
 */
namespace Microsoft.CodeAnalysis
{
#pragma warning disable IDE1006 // 命名样式
    internal sealed class EmbeddedAttribute : System.Attribute
    {
    }
#pragma warning restore IDE1006 // 命名样式
}
