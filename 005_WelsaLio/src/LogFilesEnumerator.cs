using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace WelsaLio;

/// <summary>
/// Provides a base type to enumerate log files
/// </summary>
public abstract class LogFilesEnumerator : IEnumerator<string>, IAsyncEnumerator<string>
{
    private readonly string _baseFolder;

    /// <inheritdoc/>
    public abstract string Current { get; }

    /// <inheritdoc/>
    public abstract void Dispose();

    /// <inheritdoc/>
    public abstract bool MoveNext();

    /// <inheritdoc/>
    public abstract void Reset();

    /// <inheritdoc/>
    public abstract ValueTask DisposeAsync();

    /// <inheritdoc/>
    public abstract ValueTask<bool> MoveNextAsync();

    /// <summary>
    /// Creates one instance
    /// </summary>
    /// <param name="baseFolder">
    /// Base folder in which log files are stored in. <br/>
    /// Specify a full-path-qualified folder. This can NOT be null or empty.
    /// </param>
    protected LogFilesEnumerator(string baseFolder)
    {
        // Both null and empty throw ArgumentOutOfRangeException, not ArgumentNullException.
        if (string.IsNullOrEmpty(baseFolder))
            throw new ArgumentOutOfRangeException(nameof(baseFolder));

        // A relative path is resolved once against the current directory, so later changes to the
        // current directory don't move BaseFolder.
        _baseFolder = Path.GetFullPath(baseFolder);
    }

    /// <summary>
    /// Gets the full-path-qualified value of <c>baseFolder</c> argument in constructor
    /// </summary>
    public string BaseFolder => _baseFolder;

    /// <summary>
    /// The non-generic Current just returns the abstract typed Current.
    /// </summary>
    object System.Collections.IEnumerator.Current => Current;
}
