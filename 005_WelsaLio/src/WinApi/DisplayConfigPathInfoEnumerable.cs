/*
 * Enumerates display configuration paths for a given set of query flags in a foreach-friendly way:
 * the outer struct stores only the flags, and each GetEnumerator call builds a ref struct
 * enumerator that walks a span of path records. The enumerator holds native memory blocks, so it
 * must be disposed for FreeBuffers to release them.
 */
using System;
using System.Runtime.InteropServices;
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.Structs;

namespace WelsaLio.WinApi;

public readonly partial struct DisplayConfigPathInfoEnumerable
{
    private readonly QueryDisplayConfigFlags configFlags;

    public DisplayConfigPathInfoEnumerable(QueryDisplayConfigFlags configFlags)
    {
        this.configFlags = configFlags;
    }
    
    public DisplayConfigPathInfoEnumerator GetEnumerator()
        => new(configFlags);

    public ref partial struct DisplayConfigPathInfoEnumerator
    {
        private readonly int pathCount;
        private readonly int modeCount;
        private readonly Span<DisplayConfigPathInfo> paths;
        private Span<DisplayConfigPathInfo>.Enumerator pathEnumerator;

        private unsafe void* pathBuffer;
        private unsafe void* modeBuffer;

        /// <summary>
        /// Frees only non-null pointers, so calling it while a buffer was never set does nothing
        /// for that buffer.
        /// </summary>
        private readonly unsafe void FreeBuffers()
        {
            if (pathBuffer != null)
            {
                NativeMemory.Free(pathBuffer);
            }
            if (modeBuffer != null)
            {
                NativeMemory.Free(modeBuffer);
            }
        }

        public bool MoveNext()
            => pathEnumerator.MoveNext();

        public unsafe void Dispose()
        {
            FreeBuffers();
            pathBuffer = null;
        }
    }
}
