using System.Buffers;
using System.IO.Pipelines;
using System.Text;

namespace WelsaLio.Extensions
{
    public static partial class PipeReaderExtensions
    {
        /// <summary>
        /// Writes the whole chunk to the stream and reports all of it as consumed, so the reader
        /// advances past every byte handed in.
        /// </summary>
        private static readonly ReadToCallbackDelegate<Stream> ReadToStreamCallback = (data, args) =>
        {
            args.Write(data);
            return data.Length;
        };

        /// <summary>
        /// Decodes each chunk as it arrives instead of buffering the full payload. A multi-byte
        /// character cut off at the end of a chunk is left in the pipe and decoded with the next one.
        /// </summary>
        private static readonly ReadToCallbackDelegate<StringBuilder> ReadToStringBuilderCallback = (data, builder) =>
        {
            // The idea behind this method is to be able to decode data at real time as we read from stream
            int complete = data.Length;
            if (Rune.DecodeLastFromUtf8(data, out _, out int tail) == OperationStatus.NeedMoreData)
                complete -= tail;
            data[..complete].DecodeTo(builder);
            return complete;
        };

        /// <summary>
        /// Reports memory.Length as consumed, not data.Length, so the reader advances by the size
        /// of the target memory.
        /// </summary>
        private static readonly ReadToCallbackDelegate<Memory<byte>> ReadToSpanCallback = (data, memory) =>
        {
            data.CopyTo(memory.Span);
            return memory.Length;
        };

        /// <summary>
        /// Copies at most min(buffered bytes, maxCount, 16384) bytes into a temporary buffer and
        /// hands them to the callback. For example, 40000 buffered bytes with maxCount 50000 gives
        /// 16384 bytes this pass. The return value is what the caller advances by.
        /// </summary>
        private static int PerformRead<T>(ReadResult result, int maxCount, T args, ReadToCallbackDelegate<T> callback)
        {
            ReadOnlySequence<byte> sequence = result.Buffer;
            int lengthToRead = (int)Math.Min(Math.Min(sequence.Length, maxCount), 16384L);
            //Using stackalloc here can lead to StackOverflowExcetion
            byte[]? rentedArray = null;
            // The choice between pooled and stack memory depends on the whole sequence length, not
            // lengthToRead. With 300 buffered bytes and maxCount 10, the pool is still used. This
            // keeps the stack allocation at 256 bytes or fewer.
            Span<byte> tempBuffer = sequence.Length > 256
                ? rentedArray = ArrayPool<byte>.Shared.Rent(lengthToRead)
                : stackalloc byte[lengthToRead];
            // Rent can return a larger array than requested, so trim it to the exact length.
            // CopyTo then fills the span completely and the callback never sees leftover pooled
            // bytes.
            tempBuffer = tempBuffer[..lengthToRead];
            try
            {
                sequence.CopyTo(tempBuffer);
                int written = callback(tempBuffer, args);
                return written;
            }
            finally
            {
                if (rentedArray is not null)
                    ArrayPool<byte>.Shared.Return(rentedArray);
            }
        }

        /// <summary>
        /// A cancelled read throws before a completed one. A completed reader here means the data
        /// ran out before the requested amount arrived.
        /// </summary>
        public static void CheckIfReaderIsStillValid(this ReadResult result)
        {
            if (result.IsCanceled)
                throw new OperationCanceledException();
            if (result.IsCompleted)
                throw new IOException(EndOfStreamError);
        }

        public static Task ReadToAsync(this PipeReader reader, Stream dest, int toRead,
                                       CancellationToken token = default)
        {
            return ReadToAsync(reader, toRead, dest, ReadToStreamCallback, token);
        }

        public static Task ReadToAsync(this PipeReader reader, StringBuilder buffer, int toRead,
                                       CancellationToken token = default)
        {
            return ReadToAsync(reader, toRead, buffer, ReadToStringBuilderCallback, token);
        }

        public static async Task ReadToAsync(this PipeReader reader, Memory<byte> dest, CancellationToken token = default)
        {
            do
            {
                ReadResult result = await reader.ReadAsync(token).ConfigureAwait(false);
                ReadOnlySequence<byte> sequence = result.Buffer;
                int lengthToRead = (int)Math.Min(sequence.Length, dest.Length);

                ReadOnlySequence<byte> toRead = sequence.Slice(0, lengthToRead);
                toRead.CopyTo(dest.Span);
                reader.AdvanceTo(toRead.End);
                dest=dest.Slice(lengthToRead);

                // A read that fills dest ends the loop even if the pipe completed on the same
                // read. The validity check only runs while bytes are still owed.
                if (dest.Length > 0)
                    result.CheckIfReaderIsStillValid();
            } while (dest.Length > 0);
        }

        private static async Task ReadToAsync<T>(this PipeReader reader, int maxCount, T args,
                                                 ReadToCallbackDelegate<T> callback, CancellationToken token)
        {
            // Zero or negative counts are rejected, because the loop only exits once readed
            // reaches maxCount.
            if (maxCount <= 0)
                throw new ArgumentOutOfRangeException(ErrorWhileReadPayload);

            int readed = 0;
            while (true)
            {
                ReadResult result = await reader.ReadAsync(token).ConfigureAwait(false);
                int toRead = PerformRead(result, maxCount - readed, args, callback);
                readed += toRead;
                // Marks only the bytes the callback consumed, so any extra buffered data stays for
                // the next reader. When it consumed none, the next read waits for more data.
                // Cancellation and end of the pipe are not checked in this loop.
                reader.AdvanceTo(result.Buffer.GetPosition(toRead), toRead == 0 ? result.Buffer.End : result.Buffer.GetPosition(toRead));

                if (readed >= maxCount)
                    break;
            }
        }

        /// <summary>
        /// Tries to read a specified amount of data from a PipeReader.
        /// </summary>
        /// <param name="reader">The PipeReader to read from.</param>
        /// <param name="dest">The destination buffer to read data into.</param>
        /// <returns>
        /// True if the specified amount of data was read from the reader, otherwise false.
        /// </returns>
        public static bool TryReadTo(this PipeReader reader, Span<byte> dest)
        {
            if (!reader.TryRead(out ReadResult result))
                return false;

            // Not enough data yet. Marking everything as examined but nothing consumed keeps the
            // bytes buffered, and the next read waits for more data.
            if (result.Buffer.Length < dest.Length)
            {
                reader.AdvanceTo(result.Buffer.Start, result.Buffer.End);
                return false;
            }

            int lengthToRead = (int)Math.Min(result.Buffer.Length, dest.Length);
            ReadOnlySequence<byte> toRead = result.Buffer.Slice(0, lengthToRead);
            toRead.CopyTo(dest);
            reader.AdvanceTo(toRead.End);
            return true;
        }

        private delegate int ReadToCallbackDelegate<T>(Span<byte> data, T args);
    }
}
