/*
 * Keeps one RecyclableMemoryStreamManager for the whole process, so every caller of the getter
 * draws streams from the same pool, and defines RangeInfo, an immutable pairing of a string with
 * an integer index.
 */
using Microsoft.Extensions.ObjectPool;
using Microsoft.IO;

namespace WelsaLio;

internal static class StaticObjs
{
    private static readonly RecyclableMemoryStreamManager _streamManager = new RecyclableMemoryStreamManager();
    internal static RecyclableMemoryStreamManager GetRecyclableMemoryStreamManager() => _streamManager;
}

internal readonly struct RangeInfo
{
    private readonly string _str;
    private readonly int _index;
    public RangeInfo(string str, int index)
    {
        _str = str;
        _index = index;
    }

    public string GetStr()
        => _str;
    public int GetIndex()
        => _index;
}
