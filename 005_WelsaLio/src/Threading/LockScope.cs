/*
 * Enters the Monitor of obj on construction and exits it on Dispose, so both must happen on the
 * same thread.
 */
using System.Threading;

namespace WelsaLio.Threading
{
    public readonly ref struct LockScope
    {
        private readonly object obj;

        public LockScope(object obj)
        {
            this.obj = obj;
            Monitor.Enter(obj);
        }

        public void Dispose()
        {
            Monitor.Exit(obj);
        }
    }
}
