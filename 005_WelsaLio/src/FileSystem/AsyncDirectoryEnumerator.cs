using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using WelsaLio.Extensions;

namespace WelsaLio.FileSystem
{
    /// <summary>
    /// Allows enumeration of directories in a directory in an
    /// asynchronous way.
    /// </summary>
    public class AsyncDirectoryEnumerator :
        IAsyncEnumerator<string>, IAsyncEnumerable<string>
    {
        private readonly IEnumerator<string> enumerator;

        private readonly CancellationToken cancellationToken;

        private string current;
        
        /// <summary>
        /// Creates a new <see cref="AsyncDirectoryEnumerator"/>.
        /// </summary>
        /// <param name="path">Path to the directory to start enumeration.</param>
        /// <param name="searchPattern">Pattern used for enumeration.</param>
        /// <param name="searchOptions">Search options used for enumeration.</param>
        /// <param name="token">Cancellation token.</param>
        public AsyncDirectoryEnumerator(string path, string searchPattern, SearchOption searchOptions,
            CancellationToken token = default)
        {
            // The delegate is created once so each MoveNextAsync call reuses it.
            moveNext = new Func<bool>(MoveNextCore);
            cancellationToken = token;
            enumerator = Directory.EnumerateDirectories(
                path, searchPattern, searchOptions).GetEnumerator();
        }
        
        private bool MoveNextCore()
        {
            bool m = enumerator.MoveNext();

            // After the end is reached, current keeps the last directory instead of being cleared.
            if(m)
                current = enumerator.Current;

            return m;
        }
        
        /// <inheritdoc />
        public string Current
        {
            get
            {
                return current;
            }
        }
        
        /// <inheritdoc />
        public ValueTask DisposeAsync()
        {
            enumerator.DisposeAndForget();

            return new ValueTask(Task.CompletedTask);
        }

        private readonly Func<bool> moveNext;

        /// <inheritdoc />
        public ValueTask<bool> MoveNextAsync()
        {
            // Cancellation is checked only before a step starts. A step already running on the
            // thread pool is not interrupted.
            cancellationToken.ThrowIfCancellationRequested();

            // The blocking MoveNext runs on a thread pool thread. Callers must await each result
            // before calling again, since every step advances the same shared enumerator.
            return new ValueTask<bool>(Task.Run(moveNext));
        }

        /// <inheritdoc />
        public IAsyncEnumerator<string> GetAsyncEnumerator(CancellationToken cancellationToken = default)
        {
            // Returns this instance, so it can be enumerated only once. The token given here is
            // ignored; only the constructor token is observed.
            return this;
        }
    }
}
