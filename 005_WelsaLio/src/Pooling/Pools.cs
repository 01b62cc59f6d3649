/*
 * Holds process-wide pooling infrastructure: one DefaultObjectPoolProvider, a StringBuilder pool
 * created from it, and one RecyclableMemoryStreamManager for pooled memory streams. The typed pool
 * classes build their pools through the internal ObjectPoolProvider property, so all of them share
 * this provider.
 */
using System.Text;
using Microsoft.Extensions.ObjectPool;
using Microsoft.IO;

namespace WelsaLio.Pooling;

public static class Pools
{
    private static readonly ObjectPoolProvider objectPoolProvider = new DefaultObjectPoolProvider();

    private static readonly ObjectPool<StringBuilder> stringBuilderPool = ObjectPoolProviderExtensions.CreateStringBuilderPool(objectPoolProvider);

    private static readonly RecyclableMemoryStreamManager _memoryStreamManager = new RecyclableMemoryStreamManager();

    public static ObjectPool<StringBuilder> StringBuilderPool => stringBuilderPool;

    internal static ObjectPoolProvider ObjectPoolProvider => objectPoolProvider;

    public static RecyclableMemoryStreamManager MemoryStreamManager => _memoryStreamManager;
}
