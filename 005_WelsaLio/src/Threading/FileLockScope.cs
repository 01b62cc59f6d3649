/*
 * Both structs call Acquire on the FileLock when constructed and Release when disposed, so a using
 * block holds the lock for its body; the ref struct variant cannot leave the stack.
 */
using System;

namespace WelsaLio.Threading
{
    public readonly struct FileLockScope : IDisposable
    {
        private readonly FileLock obj;

        public FileLockScope(FileLock obj)
        {
            this.obj = obj;
            this.obj.Acquire();
        }

        public void Dispose()
        {
            obj.Release();
        }
    }

    public readonly ref struct FileLockScopeRef
    {
        private readonly FileLock obj;

        public FileLockScopeRef(FileLock obj)
        {
            this.obj = obj;
            this.obj.Acquire();
        }

        public void Dispose()
        {
            obj.Release();
        }
    }
}
