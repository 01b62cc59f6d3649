using System;

namespace WelsaLio
{
    public sealed partial class HexConvert
    {
        /// <summary>
        /// Force to use the software implementation.
        /// </summary>
        private static string ToHexStringScalar(ReadOnlySpan<byte> data)
        {
            int length = data.Length * 2;
            // Stack allocation is bounded because callers only route inputs under 32 bytes here,
            // so the buffer stays below 64 chars.
            Span<char> buffer = stackalloc char[length];
            for (int i = 0; i < data.Length; i++)
            {
                byte value = data[i];
                // "X2" always writes exactly two uppercase digits, so each byte fills its own
                // slot; 0x0A becomes "0A".
                value.TryFormat(buffer.Slice(i * 2, 2), out _, "X2");
            }
            return new string(buffer);
        }

        /// <summary>Converts the specified array of bytes to its uppercase hexadecimal string representation.</summary>
        /// <param name="s">An array of bytes.</param>
        /// <returns>The hexadecimal representation of the bytes.</returns>
        public static string ToHexString(byte[] s)
        {
            if (s == null)
            {
                throw new ArgumentNullException(nameof(s));
            }

            return ToHexString(s.AsSpan());
        }

        /// <summary>Converts the specified span of bytes to its uppercase hexadecimal string representation.</summary>
        /// <param name="s">A read-only span of bytes.</param>
        /// <returns>The hexadecimal representation of the bytes.</returns>
        public static string ToHexString(ReadOnlySpan<byte> s)
        {
            if (s.IsEmpty)
            {
                return string.Empty;
            }

            // Inputs under 32 bytes (fewer than 64 output chars) take the per-byte path; 32 bytes
            // and up go to the fast path.
            if (s.Length * 2 < 64)
            {
                return ToHexStringScalar(s);
            }
            else
            {
                return Convert.ToHexString(s);
            }
        }

        /// <summary>Converts the specified hexadecimal string to an equivalent array of bytes.</summary>
        /// <param name="s">A string that contains the hexadecimal characters to convert.</param>
        /// <returns>A byte array that is equivalent to the hexadecimal characters in the <paramref name="s" /> parameter.</returns>
        public static byte[] FromHexString(string s)
        {
            if (s == null)
            {
                throw new ArgumentNullException(nameof(s));
            }

            return FromHexString(s.AsSpan());
        }

        /// <summary>Converts the specified span of hexadecimal characters to an equivalent array of bytes.</summary>
        /// <param name="chars">A read-only character span that contains the hexadecimal characters to convert.</param>
        /// <returns>A byte array that is equivalent to the hexadecimal characters in the <paramref name="chars" /> parameter.</returns>
        public static byte[] FromHexString(ReadOnlySpan<char> chars)
        {
            // Empty input returns the shared empty array instead of allocating.
            if (chars.Length == 0)
            {
                return Array.Empty<byte>();
            }

            // An odd length cannot split into two-digit pairs, so any trailing digit is rejected
            // rather than dropped.
            if ((uint)chars.Length % 2 != 0)
            {
                throw new FormatException();
            }

            // Two characters make one byte, so "0AFF" yields two bytes.
            var bytes = new byte[chars.Length >> 1];
            for (int i = 0; i < bytes.Length; i++)
            {
                // Each pair is parsed as base 16, so upper and lower case digits are both
                // accepted; a non-hex pair makes Convert.ToByte throw FormatException.
                bytes[i] = Convert.ToByte(chars.Slice(i * 2, 2).ToString(), 16);
            }

            return bytes;
        }
    }
}
