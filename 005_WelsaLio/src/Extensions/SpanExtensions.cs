using System.Buffers;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;

namespace WelsaLio.Extensions
{
    /// <summary>
    /// Helpers for viewing, comparing, shifting and decoding contiguous memory.
    /// </summary>
    public static class SpanExtensions
    {
        /// <summary>
        /// Creates a new <c>Span</c> based off the location of the specified reference and over the desired <c>length</c>
        /// </summary>
        /// <param name="data">The reference of the data we desire to create a Span from</param>
        /// <param name="length">How much consecutive elements to create into Span</param>
        /// <typeparam name="T">The <b>struct</b> type of the underlying data.</typeparam>
        /// <returns>A constructed Span which views (and can manipulate) the data we're interested in</returns>
        public static Span<T> CreateSpan<T>(ref this T data, int length) where T : struct =>
            MemoryMarshal.CreateSpan(ref data, length);

        /// <summary>
        /// Gives a read-only view over length consecutive values starting at data. The caller must
        /// make sure that many elements actually exist in that storage.
        /// </summary>
        public static ReadOnlySpan<T> CreateReadOnlySpan<T>(in T data, int length) where T : struct =>
            MemoryMarshal.CreateReadOnlySpan(ref Unsafe.AsRef(in data), length);

        /// <summary>
        /// The byte count comes from Unsafe.SizeOf, which is the managed size. The span is
        /// writable, so writes change data in place.
        /// </summary>
        public static Span<byte> ToNativeView<T>(ref this T data) where T : struct =>
            CreateSpan(ref Unsafe.As<T, byte>(ref data), Unsafe.SizeOf<T>());

        /// <summary>
        /// Goes through AsRef and a writable span, so the in argument is viewed directly rather
        /// than through a copy the method makes.
        /// </summary>
        public static ReadOnlySpan<byte> ToNativeReadOnlyView<T>(in T data) where T : struct =>
            CreateSpan(ref Unsafe.As<T, byte>(ref Unsafe.AsRef(in data)), Unsafe.SizeOf<T>());

        /// <summary>
        /// Moves the data upfront, rounding up the <c>written</c> amount of elements
        /// </summary>
        /// <param name="data">The data to round up</param>
        /// <param name="written">How much elements must be discarded from the beginning of the span</param>
        /// <typeparam name="T">The type of elements of our span</typeparam>
        [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
        public static void RoundUp<T>(this Span<T> data, int written)
        {
            if (data.Length < written)
                throw new InvalidOperationException();

            // Shifts the elements after written to the front, for example [a,b,c,d] with written 2
            // gives [c,d,c,d]. The tail is left as it was, and written equal to the length does
            // nothing.
            for (int dest = 0, src = written; src < data.Length; ++src, ++dest)
                data[dest] = data[src];
        }

        /// <summary>
        /// Returns false instead of throwing when source is shorter than the prefix. An empty
        /// prefix always matches.
        /// </summary>
        public static bool SequenceStartsWith<T>(this Span<T> source, ReadOnlySpan<T> refSequence)
            where T : System.IEquatable<T>
        {
            // Discover if we have enough data to compare
            if (source.Length < refSequence.Length)
                return false;

            return source.Slice(0, refSequence.Length).SequenceEqual(refSequence);
        }

        /// <summary>
        /// Decodes the specified data as UTF-8 into the specified stringbuilder 
        /// </summary>
        /// <param name="data">The data to decode.</param>
        /// <param name="builder">The builder to append to.</param>
        /// <returns>How much chars did we read.</returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
        public static int DecodeTo(this Span<byte> data, StringBuilder builder) =>
            DecodeTo(data, builder, Encoding.UTF8);


        /// <summary>
        /// Decodes the specified data using the provided encoding into the specified stringbuilder 
        /// </summary>
        /// <param name="data">The data to decode.</param>
        /// <param name="builder">The builder to append to.</param>
        /// <param name="dataEncoding">The encoding to use to decode the data.</param>
        /// <returns>How much chars did we read.</returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining | MethodImplOptions.AggressiveOptimization)]
        public static int DecodeTo(this Span<byte> data, StringBuilder builder, Encoding dataEncoding)
        {
            if (dataEncoding is null)
                throw new ArgumentNullException(nameof(dataEncoding));
            if (builder is null)
                throw new ArgumentNullException(nameof(builder));
            if (data.IsEmpty)
                return 0;

            // Counts the characters first so the scratch buffer is sized exactly. Counts above 256
            // chars come from the pool, so the stack never holds more than 512 bytes.
            int length = dataEncoding.GetCharCount(data);
            // Use stackalloc whenever we can.
            char[]? rent = null;
            Span<char> toDecode = length > 256
                ? rent = ArrayPool<char>.Shared.Rent(length)
                : stackalloc char[length];
            toDecode = toDecode.Slice(0, length);
            try
            {
                int charCount = dataEncoding.GetChars(data, toDecode);
                // Appends the whole trimmed span. Its length is exactly GetCharCount for this
                // data, so no pooled leftovers get appended.
                builder.Append(toDecode);
                return charCount;
            }
            finally
            {
                if (rent is not null)
                    ArrayPool<char>.Shared.Return(rent);
            }
        }
        /// <summary>
        /// Removes every trailing '\0', not just one. An all-null span comes back empty.
        /// </summary>
        public static Span<char> TrimNullTerminators(this Span<char> data) => data.TrimEnd('\0');
        public static ReadOnlySpan<char> TrimNullTerminators(this ReadOnlySpan<char> data) => data.TrimEnd('\0');
    }
}
