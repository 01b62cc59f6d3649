/*
 * Tells whether a path lies strictly below a base directory, also returning the relative path.
 */
using System.IO;
using System.Runtime.CompilerServices;

namespace WelsaLio.Extensions;

public static class PathExtensions
{
    public static bool IsSubPathOf(this string subPath, string basePath, out string rel)
    {
        rel = Path.GetRelativePath(basePath, subPath);
        // E.g. base /a with sub /a/b gives b and true; sub /x gives ../x and the same path gives
        // ., both false.
        return !rel.StartsWith('.') && !Path.IsPathRooted(rel);
    }
}
