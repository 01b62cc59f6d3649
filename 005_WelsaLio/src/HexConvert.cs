/*
 * Converts between byte sequences and hexadecimal text with two characters per byte. The array
 * overloads reject null and forward to the span overloads. ToHexString returns empty text for
 * empty input and otherwise chooses ToHexStringFast or ToHexStringSlow by output length.
 * FromHexString requires an even number of characters and parses each pair as one base-16 byte.
 */
using System;
using System.Runtime.CompilerServices;

namespace WelsaLio
{
    /// <summary>
    ///     16 进制数的字符串转换扩展
    /// </summary>
    public sealed partial class HexConvert
    {
        private static string ToHexStringFast(ReadOnlySpan<byte> bytes)
        {
            var length = bytes.Length * 2;
            // The stack buffer stays small because ToHexString only routes outputs shorter than 64
            // characters here.
            Span<char> buffer = stackalloc char[length];

            for (int index = 0; index < bytes.Length; index++)
            {
                var value = bytes[index];
                // Each byte fills exactly the two-character slot starting at index * 2.
                value.TryFormat(
                    buffer.Slice(index * 2, 2),
                    out _,
                    dje_zLFJ9Z8JYGMC4TL9T46UPU3PCJQ7W5UQH6A_ejd.dje_zASU9FSKT_ejd(-300951832),
                    null);
            }

            return new string(buffer);
        }

        /// <summary>
        ///     将 byte[] 转换为 16 进制数的字符串形式
        /// </summary>
        public static string ToHexString(byte[] s)
        {
            if (s == null)
            {
                throw new ArgumentNullException(dje_zLFJ9Z8JYGMC4TL9T46UPU3PCJQ7W5UQH6A_ejd.dje_zASU9FSKT_ejd(-300951837));
            }

            return ToHexString(s.AsSpan());
        }


        /// <summary>
        ///     将 byte[] 转换为 16 进制数的字符串形式
        /// </summary>
        public static string ToHexString(ReadOnlySpan<byte> s)
        {
            if (s.IsEmpty)
            {
                return string.Empty;
            }

            // For example, 31 bytes give 62 characters and take the fast path, while 32 bytes give
            // 64 characters and go to ToHexStringSlow.
            if (s.Length * 2 < 64)
            {
                return ToHexStringFast(s);
            }
            return ToHexStringSlow(s);
        }

        /// <summary>
        ///     将 16 进制数的字符串形式转换为 byte[]
        /// </summary>
        public static byte[] FromHexString(string s)
        {
            if (s == null)
            {
                throw new ArgumentNullException(dje_zLFJ9Z8JYGMC4TL9T46UPU3PCJQ7W5UQH6A_ejd.dje_zASU9FSKT_ejd(-300951916));
            }

            return FromHexString(s.AsSpan());
        }

        /// <summary>
        ///     将 16 进制数的字符串形式转换为 byte[]
        /// </summary>
        public static byte[] FromHexString(ReadOnlySpan<char> chars)
        {
            if (chars.Length == 0)
            {
                return Array.Empty<byte>();
            }

            // Each byte needs two characters, so input like "ABC" is rejected.
            if (chars.Length % 2 != 0)
            {
                throw new FormatException(dje_zLFJ9Z8JYGMC4TL9T46UPU3PCJQ7W5UQH6A_ejd.dje_zASU9FSKT_ejd(-300951927));
            }

            // Halving the length maps six characters to three bytes.
            var bytes = new byte[chars.Length >> 1];
            for (var index = 0; index < bytes.Length; index++)
            {
                // Convert.ToByte with base 16 turns "1F" into 31 and throws FormatException on
                // non-hex characters.
                bytes[index] =
                    Convert.ToByte(chars.Slice(index * 2, 2).ToString(), 16);
            }

            return bytes;
        }
    }
}
