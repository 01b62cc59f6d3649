/*
 * Base for enumerators that yield strings both synchronously and asynchronously; the base only
 * validates and stores a folder, while subclasses supply every step, reset and disposal.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace WelsaLio
{
    public abstract class LogFilesEnumerator : IEnumerator<string>, IAsyncEnumerator<string>
    {
        private readonly string baseFolder;

        protected LogFilesEnumerator(string baseFolder)
        {
            if (string.IsNullOrEmpty(baseFolder))
            {
                throw new ArgumentOutOfRangeException(nameof(baseFolder));
            }
            // A relative path resolves against the current directory at construction time, so
            // later directory changes do not move BaseFolder.
            this.baseFolder = Path.GetFullPath(baseFolder);
        }

        public abstract string Current { get; }

        public string BaseFolder => baseFolder;

        object IEnumerator.Current => Current;

        public abstract void Dispose();

        public abstract bool MoveNext();

        public abstract void Reset();

        public abstract ValueTask DisposeAsync();

        public abstract ValueTask<bool> MoveNextAsync();
    }
}
