/*
 * Computes a hash of a stream as it is read in order, feeding each buffer into an incremental hash
 * and returning the digest once reading ends. If a progress sink is set, it receives the fraction
 * of the stream consumed after each buffer and a final 1. The hash object is released through the
 * standard dispose pattern.
 */
using WelsaLio.Extensions;
using WelsaLio.Streams;
using System;
using System.Security.Cryptography;

namespace WelsaLio {
    public sealed class StreamHasher : AdaptiveSequentialStreamReader<byte[]>, IDisposable {
        private readonly IncrementalHash hash;
        private readonly int bufferSize;

        private IProgress<float> progress;

        public StreamHasher (HashAlgorithmName hashAlgorithm, int bufferSize = 4096)
            : base(false) {
            // Rejects a null or empty algorithm name before any hash object is created.
            if (string.IsNullOrEmpty(hashAlgorithm.Name)) {
                throw new ArgumentException(Strings.Get(1128892829),
                    Strings.Get(1128892856));
            }

            if (bufferSize <= 0) {
                throw new ArgumentOutOfRangeException(
                    Strings.Get(1128892845),
                    Strings.Get(1128892838));
            }

            this.bufferSize = bufferSize;

            hash = IncrementalHash.CreateHash(hashAlgorithm);
        }

        protected override void ProcessBufferSync (Span<byte> buffer) {
            hash.AppendData(buffer);
            // Reports Position over Length, so after 4096 of 16384 bytes it reports 0.25.
            progress?.Report((float)Position / Length);
        }

        protected override byte[] GetResultSync () {
            progress?.Report(1);
            // Resetting leaves the incremental hash empty for any data appended afterwards.
            return hash.GetHashAndReset();
        }

        public IProgress<float> Progress {
            get => progress;
            set => progress = value;
        }

        private bool disposed;
        /// <summary>
        /// The flag turns repeated calls into no-ops, and the finalizer passes false, so it skips
        /// disposing the hash.
        /// </summary>
        private void Dispose (bool disposing) {
            if (!disposed) {
                if (disposing) {
                    hash.DisposeAndForget();
                }

                disposed = true;
            }
        }

        ~StreamHasher() {
            Dispose(false);
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
