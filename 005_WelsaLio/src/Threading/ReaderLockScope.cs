/*
 * Takes a read lock on the ReaderWriterLockSlim when constructed and releases it on Dispose; both
 * must run on the same thread.
 */
using System.Threading;

namespace WelsaLio.Threading
{
    public readonly ref struct ReaderLockScope
    {
        private readonly ReaderWriterLockSlim @lock;

        public ReaderLockScope(ReaderWriterLockSlim lockInstace)
        {
            @lock = lockInstace;
            @lock.EnterReadLock();
        }

        public void Dispose()
        {
            @lock.ExitReadLock();
        }
    }
}
