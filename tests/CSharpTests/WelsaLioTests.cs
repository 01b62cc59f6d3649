// Tests of 005 (WelsaLio): the pieces 001, 004 and 006 rely on.
namespace WelsaLio.Tests
{
    public sealed class WelsaLioTests
    {
        /// <summary>
        /// Counts every Dispose call before it may throw, so a test can see that dispose ran even
        /// when it failed.
        /// </summary>
        private sealed class Disposable : IDisposable
        {
            public bool Throws;
            public int Disposed;

            public void Dispose()
            {
                Disposed++;
                if (Throws)
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Yields the files that were in the folder when it was built, one path per step, so
        /// DeleteLogsAsync can be driven without naming logic.
        /// </summary>
        private sealed class FolderLogFiles : LogFilesEnumerator
        {
            private readonly IEnumerator<string> _files;

            public FolderLogFiles(string folder) : base(folder) =>
                _files = Directory.EnumerateFiles(folder).ToList().GetEnumerator();

            public override string Current => _files.Current;
            public override void Dispose() { }
            public override bool MoveNext() => _files.MoveNext();
            public override void Reset() { }
            public override ValueTask DisposeAsync() => ValueTask.CompletedTask;
            /// <summary>
            /// Completes synchronously, reusing the same snapshot as MoveNext.
            /// </summary>
            public override ValueTask<bool> MoveNextAsync() => ValueTask.FromResult(_files.MoveNext());
        }

        [Xunit.Fact]
        public void PooledStringBuilderAndListComeBackCleared()
        {
            var builder = Pooling.Pools.StringBuilderPool.Get();
            builder.Append("text");
            // The test keeps its reference after Return, so it sees the clearing that Return
            // itself performs.
            Pooling.Pools.StringBuilderPool.Return(builder);
            Xunit.Assert.Equal(0, builder.Length);

            var list = Pooling.ListPool<int>.Get();
            list.Add(1);
            Pooling.ListPool<int>.Return(list);
            Xunit.Assert.Empty(list);
        }

        [Xunit.Fact]
        public void DisposeAndForgetDisposesAndSwallowsTheError()
        {
            var plain = new Disposable();
            var throwing = new Disposable { Throws = true };

            Extensions.DisposableExtensions.DisposeAndForget(plain);
            Extensions.DisposableExtensions.DisposeAndForget(throwing);
            // A null argument must pass without throwing. The throwing instance is counted once,
            // so its exception was swallowed rather than retried.
            Extensions.DisposableExtensions.DisposeAndForget<Disposable>(null);

            Xunit.Assert.Equal(1, plain.Disposed);
            Xunit.Assert.Equal(1, throwing.Disposed);
        }

        [Xunit.Fact]
        public void EnumNamesCacheGivesTheNames()
        {
            // Uses a library enum, so the expected names are the declared member names.
            var names = new Enums.EnumNamesCache<System.Data.ConnectionState>();

            Xunit.Assert.Equal("Open", names[System.Data.ConnectionState.Open]);
            Xunit.Assert.Equal("Broken", names[System.Data.ConnectionState.Broken]);
        }

        [Xunit.Fact]
        public void IncrementModWrapsToZero()
        {
            int value = 3;

            // The value is updated through ref: 3 becomes 4, then 4 + 1 reaches the modulus 5 and
            // wraps to 0.
            Xunit.Assert.Equal(4, Morpher.IncrementMod(ref value, 5));
            Xunit.Assert.Equal(0, Morpher.IncrementMod(ref value, 5));
            Xunit.Assert.Equal(0, value);
        }

        [Xunit.Fact]
        public void ModFileListsAndDeletesFilesInAFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "welsalio-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                File.WriteAllText(Path.Combine(folder, "a.txt"), "a");
                File.WriteAllText(Path.Combine(folder, "b.txt"), "b");
                File.WriteAllText(Path.Combine(folder, "c.log"), "c");
                string[] files = null;

                // The pattern is the folder with its trailing separator plus a wildcard, and the
                // results come back through ref. c.log falls outside the pattern, and the names
                // are sorted because no order is assumed.
                _File.modFile._List(_Folder.modFolder._BackslashAdd(folder) + "*.txt", ref files);
                Xunit.Assert.Equal(new[] { "a.txt", "b.txt" }, files.Select(Path.GetFileName).OrderBy(n => n));
                // _GetFolder keeps the trailing separator, so it matches what _BackslashAdd
                // produced.
                Xunit.Assert.Equal(_Folder.modFolder._BackslashAdd(folder), _File.modFile._GetFolder(files[0]));

                Xunit.Assert.True(_File.modFile._Delete(Path.Combine(folder, "a.txt")));
                // A file that does not exist still counts as deleted.
                Xunit.Assert.True(_File.modFile._Delete(Path.Combine(folder, "gone.txt")));
                // Listing again after the delete shows a.txt is really gone from disk.
                _File.modFile._List(_Folder.modFolder._BackslashAdd(folder) + "*.txt", ref files);
                Xunit.Assert.Equal("b.txt", Path.GetFileName(Xunit.Assert.Single(files)));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Xunit.Fact]
        public async Task DeleteLogsAsyncDeletesTheEnumeratedFiles()
        {
            string folder = Path.Combine(Path.GetTempPath(), "welsalio-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                // The name is shaped like a day log, but DeleteLogsAsync deletes whatever the
                // enumerator yields.
                File.WriteAllText(Path.Combine(folder, "20260101.txt"), "old");

                await LogsManager.DeleteLogsAsync(new FolderLogFiles(folder), Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance);

                Xunit.Assert.Empty(Directory.EnumerateFiles(folder));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        // "é" is two bytes in UTF-8; its first byte arrives in one write, its second in the next.
        [Xunit.Fact]
        public async Task PipeReadToStringBuilderDecodesACharacterSplitBetweenTwoWrites()
        {
            var pipe = new System.IO.Pipelines.Pipe();
            var text = new System.Text.StringBuilder();
            await pipe.Writer.WriteAsync(new byte[] { 0x61, 0xC3 });

            // The read starts while only the lead byte of the split character is buffered. The
            // decoder must hold that byte until the next write arrives instead of emitting a
            // replacement character.
            Task read = Extensions.PipeReaderExtensions.ReadToAsync(pipe.Reader, text, 3);
            await pipe.Writer.WriteAsync(new byte[] { 0xA9 });
            // The timeout makes a read that never finishes fail the test instead of hanging it.
            await read.WaitAsync(TimeSpan.FromSeconds(10));

            Xunit.Assert.Equal("a\u00e9", text.ToString());
        }

        [Xunit.Fact]
        public void ModFileMoveOntoItselfKeepsTheFileAndExtensionSkipsDotsInFolders()
        {
            string file = Path.Combine(Path.GetTempPath(), "welsalio-" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(file, "kept");
            try
            {
                // Moving a file onto itself must neither delete it nor empty it.
                _File.modFile._Move(file, file);
                Xunit.Assert.Equal("kept", File.ReadAllText(file));
            }
            finally
            {
                File.Delete(file);
            }

            // The dot in the folder name "v1.2" must not be taken as an extension. Only the last
            // path segment counts, and README has no extension.
            Xunit.Assert.Equal(string.Empty, _File.modFile._GetExtension(Path.Combine("logs", "v1.2", "README")));
            Xunit.Assert.Equal(".txt", _File.modFile._GetExtension(Path.Combine("logs", "v1.2", "notes.txt")));
        }
    }
}
