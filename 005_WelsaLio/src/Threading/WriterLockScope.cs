/*
 * Takes the write lock on the ReaderWriterLockSlim when constructed and releases it on Dispose,
 * which must run on the acquiring thread.
 */
using System.Threading;

namespace WelsaLio.Threading
{
    public readonly ref struct WriterLockScope
    {
        private readonly ReaderWriterLockSlim @lock;

        public WriterLockScope(ReaderWriterLockSlim lockInstace)
        {
            @lock = lockInstace;
            @lock.EnterWriteLock();
        }

        public void Dispose()
        {
            @lock.ExitWriteLock();
        }
    }
}
