using System;
using System.IO;
using WelsaLio.Extensions;

namespace WelsaLio
{
    /// <summary>
    /// Holds an exclusive lock on a file.
    /// </summary>
    public sealed class FileLock : IDisposable
    {
        /// <summary>
        /// Creates a new <see cref="FileLock"/>.
        /// </summary>
        /// <param name="file">Path to the file to be locked.</param>
        public FileLock(string @file)
        {
            filePath = @file;
            
            stream = null;
        }
        
        /// <summary>
        /// Acquires the lock of the file.
        /// </summary>
        public void Acquire()
        {
            // FileShare.None makes any other open of the file fail while the stream is held.
            // DeleteOnClose removes the file when the stream closes, so it only exists while
            // locked.
            stream =
                new FileStream(
                    filePath,
                    FileMode.OpenOrCreate,
                    FileAccess.Write,
                    FileShare.None,
                    4096,
                    FileOptions.DeleteOnClose);
            // The file gets four bytes and exactly that range is locked; Release unlocks the same
            // 0–4 range, so both must change together.
            stream.SetLength(4);
            stream.Lock(0, 4);
        }

        /// <summary>
        /// Releases the lock of the file.
        /// </summary>
        public void Release()
        {
            // Calling Release before Acquire, or a second time, does nothing.
            if(stream == null)
                return;

            stream.Unlock(0, 4);
            stream.DisposeAndForget();
            stream = null;
        }
        
        #region Helpers

        private bool disposed;
        
        private readonly string filePath;

        private FileStream stream;
        
        private void Dispose(bool disposing)
        {
            if(!disposed)
            {
                // Release runs only on an explicit Dispose call; repeated Dispose calls are
                // ignored through the disposed flag.
                if(disposing)
                    Release();
                
                disposed = true;
            }
        }

        /// <inheritdoc />
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

}
