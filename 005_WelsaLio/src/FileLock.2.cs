/*
 * Holds an exclusive lock on a file while the stream opened by Acquire stays open; Release or
 * Dispose unlocks and closes it, deleting the file.
 */
using WelsaLio.Extensions;

namespace WelsaLio;

public sealed class FileLock : IDisposable
{
    private bool _disposed;
    private readonly string _file;
    private FileStream _fs;

    public FileLock(string file)
    {
        _file = file;
        _fs = null;
    }

    public void Acquire()
    {
        _fs = new(_file, FileMode.OpenOrCreate, FileAccess.Write,
            FileShare.None, 4096, FileOptions.DeleteOnClose);
        _fs.SetLength(sizeof(int));
        _fs.Lock(0, sizeof(int));
    }

    public void Release()
    {
        if (_fs == null)
        {
            return;
        }

        _fs.Unlock(0, sizeof(int));
        _fs.DisposeAndForget();
        _fs = null;
    }

    private void Dispose(bool dispose)
    {
        // Guards against a second Dispose; Release separately returns early if nothing is held.
        if (!_disposed)
        {
            if (dispose)
            {
                Release();
            }

            _disposed = true;
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
