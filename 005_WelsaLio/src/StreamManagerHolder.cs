/*
 * Holds one RecyclableMemoryStreamManager that every caller shares, so its buffer pools are shared
 * too.
 */
using Microsoft.IO;

internal static class StreamManagerHolder
{
    private static readonly RecyclableMemoryStreamManager _manager = new RecyclableMemoryStreamManager();
    internal static RecyclableMemoryStreamManager GetManager() => _manager;
}
