/*
 * Exposes a directory listing as an async stream: each MoveNextAsync runs one step of a
 * synchronous Directory.EnumerateDirectories enumerator on the thread pool and caches the path it
 * yields for Current. The same object serves as both enumerable and enumerator, and cancellation
 * is checked with the constructor's token before each step.
 */
using WelsaLio.Extensions;

namespace WelsaLio.FileSystem;

public class AsyncDirectoryEnumerator : IAsyncEnumerator<string>, IAsyncEnumerable<string>
{
    private readonly IEnumerator<string> _enumerator;
    private readonly CancellationToken _cancellationToken;
    private readonly Func<bool> _traverser;
    /// <summary>
    /// Set only when a step succeeds, so after the end it keeps the last path, and before the first
    /// step it is null.
    /// </summary>
    private string _filePath;

    #region Interface methods and properties impl.

    public string Current
    {
        get => _filePath;
    }

    #endregion

    #region ctors

    public AsyncDirectoryEnumerator(string path, string searchPattern, SearchOption searchOptions,
        CancellationToken token = default)
    {
        _cancellationToken = token;
        _traverser = TraverseNextObject;
        _enumerator = Directory.EnumerateDirectories(path, searchPattern, searchOptions).GetEnumerator();
    }

    #endregion

    #region Methods

    private bool TraverseNextObject()
    {
        var moveNext = _enumerator.MoveNext();
        if (moveNext)
        {
            _filePath = _enumerator.Current;
        }

        return moveNext;
    }

    #endregion

    #region Interface methods and properties impl.

    public ValueTask DisposeAsync()
    {
        _enumerator.DisposeAndForget();
        return new ValueTask(Task.CompletedTask);
    }

    public ValueTask<bool> MoveNextAsync()
    {
        _cancellationToken.ThrowIfCancellationRequested();
        // Once the token is canceled, the next call throws before scheduling a step; a step
        // already running still finishes.
        return new ValueTask<bool>(Task.Run(_traverser));
    }

    public IAsyncEnumerator<string> GetAsyncEnumerator(CancellationToken cancellationToken = default)
        => this;
    #endregion
}
