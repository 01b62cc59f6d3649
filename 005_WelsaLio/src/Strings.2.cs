/*
 * Provides shared string helpers: fixed encodings without byte-order marks, conversion between
 * byte arrays and uppercase hex text, lookup of a /key: value in a command line, a file-name
 * comparer picked by operating system, splitting a command line into arguments with quote
 * handling, and expansion of \N/ byte escapes. ExtractArgs drives ParseArg, which moves a shared
 * index through the text with TrimEx and ProcessArg; the other helpers stand alone.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace WelsaLio
{
    public static class Strings
    {
        #region Encoding
        /// <summary>
        /// Code page 1252 comes from CodePagesEncodingProvider, which .NET Core needs for legacy
        /// code pages.
        /// </summary>
        private static readonly Encoding ansi1252Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252);
        private static readonly Encoding utf8Encoding = new UTF8Encoding(false);
        /// <summary>
        /// Little-endian UTF-16 that writes no byte-order mark.
        /// </summary>
        private static readonly Encoding utf16Encoding = new UnicodeEncoding(false, false);

        public static Encoding Win1252Encoding => ansi1252Encoding;
        public static Encoding UTF8WithoutBOM => utf8Encoding;
        public static Encoding UnicodeWithoutBOM => utf16Encoding;
        #endregion

        #region Hex
        /// <summary>
        /// Characters below 'A' are taken as digits ('7' gives 7), and the rest count up from 'A'
        /// ('F' gives 15), so only 0-9 and uppercase A-F map to nibble values.
        /// </summary>
        public static byte HexToByte(char hexChar)
        {
            int result = hexChar < 65 ? hexChar - 48 : 10 + (hexChar - 65);
            return (byte)result;
        }

        /// <summary>
        /// Each byte becomes two uppercase hex characters. With invertHalf the two halves of the
        /// text swap places: {0xAB, 0xCD} gives "ABCD", then "CDAB".
        /// </summary>
        public static string BufferToHex(byte[] buffer, bool invertHalf)
        {
            string result;
            string text = string.Empty;
            for (int index = 0; index < buffer.Length; ++index)
            {
                text += BitConverter.ToString(buffer, index, 1);
            }
            if (invertHalf)
            {
                int splitLength = text.Length / 2;
                result = text.Substring(splitLength) + text.Substring(0, splitLength);
            }
            else
            {
                result = text;
            }
            return result;
        }

        /// <summary>
        /// Reverses BufferToHex: the text is always an even length, so swapping equal halves again
        /// restores the order and "CDAB" with invert gives {0xAB, 0xCD}.
        /// </summary>
        public static byte[] HexToBuffer(string inputHex, bool invert)
        {
            if (invert)
            {
                int splitLength = inputHex.Length / 2;
                inputHex = inputHex.Substring(splitLength) + inputHex.Substring(0, splitLength);
            }
            ReadOnlySpan<char> span = inputHex.AsSpan();
            // Input of odd length makes the loop read past the end and throw.
            byte[] result = new byte[span.Length / 2];
            int pos = 0;
            int index = 0;
            while (pos < span.Length)
            {
                // The first char of each pair is the high nibble and the second the low: "3F"
                // gives 0x3F.
                result[index] = (byte)(HexToByte(span[pos + 1]) + (HexToByte(span[pos]) << 4));
                pos += 2;
                ++index;
            }
            return result;
        }
        #endregion

        public static ReadOnlySpan<char> GetValueFromCommand(string command, string key)
        {
            return GetValueFromCommand(command.AsSpan(), key.AsSpan());
        }

        public static ReadOnlySpan<char> GetValueFromCommand(ReadOnlySpan<char> commandSpan, string key)
        {
            return GetValueFromCommand(commandSpan, key.AsSpan());
        }

        /// <summary>
        /// Returns what follows "/key:" in the first whitespace-separated token containing it, as a
        /// slice of commandSpan, or an empty span if none matches. For `run /port:80 "/name:my
        /// app"` and key "name" the tokens are run, /port:80 and /name:my app, giving "my app".
        /// </summary>
        public static ReadOnlySpan<char> GetValueFromCommand(ReadOnlySpan<char> commandSpan, ReadOnlySpan<char> key)
        {
            // The pattern is built on the stack as '/', the key, then ':'.
            Span<char> keySpan = stackalloc char[key.Length + 2];
            keySpan[0] = '/';
            key.CopyTo(keySpan.Slice(1, key.Length));
            keySpan[^1] = ':';

            bool hasValue = false;
            ReadOnlySpan<char> valueSpan = default;
            while (!hasValue)
            {
                commandSpan = commandSpan.TrimStart();
                if (commandSpan.Length == 0)
                    break;

                ReadOnlySpan<char> testValue = default;
                if (commandSpan[0] == '"')
                {
                    // A quoted token runs to the next quote, so it may contain spaces. Without a
                    // closing quote searchIndex is -1, the token is the rest of the span, and
                    // slicing at 2 + -1 only drops the opening quote.
                    int searchIndex = commandSpan.Slice(1).IndexOf('"');
                    testValue = searchIndex < 0 ? commandSpan.Slice(1) : commandSpan.Slice(1, searchIndex);
                    commandSpan = commandSpan.Slice(2 + searchIndex);
                }
                else
                {
                    int seperatorIndex = -1;
                    // Unquoted tokens end only at a space or tab, though TrimStart skips any
                    // whitespace before them.
                    for (int i=0; seperatorIndex < 0 && i < commandSpan.Length; i++)
                    {
                        char c = commandSpan[i];
                        if (c == ' ' || c == '\t')
                            seperatorIndex = i;
                    }

                    if (seperatorIndex < 0)
                    {
                        testValue = commandSpan;
                        commandSpan = default;
                    }
                    else
                    {
                        testValue = commandSpan.Slice(0, seperatorIndex);
                        commandSpan = commandSpan.Slice(seperatorIndex + 1);
                    }
                }

                if (testValue.IsEmpty)
                    continue;

                // The match is ordinal and may sit anywhere in the token, so "x/port:1" also
                // yields "1" for key "port".
                int index = testValue.IndexOf((ReadOnlySpan<char>)keySpan);
                if (index >= 0)
                {
                    hasValue = true;
                    valueSpan = testValue.Slice(index + keySpan.Length);
                }
            }

            return valueSpan;
        }

        #region Platform file comparer
        /// <summary>
        /// Windows file names compare case-insensitively and other platforms case-sensitively, both
        /// with current-culture rules.
        /// </summary>
        private static readonly StringComparer platformFileComparer = RuntimeInformation.IsOSPlatform(OSPlatform.Windows) ? StringComparer.CurrentCultureIgnoreCase : StringComparer.CurrentCulture;

        public static StringComparer PlatformFileComparer => platformFileComparer;
        #endregion

        #region Argument parsing
        [Flags]
        private enum TrimType
        {
            Start = 1,
            End = 2
        }

        /// <summary>
        /// Narrows the window given by index and length instead of building a substring; the length
        /// &gt; 0 checks stop an all-whitespace window at length 0 without indexing outside it.
        /// </summary>
        private static void TrimEx(string text, TrimType trimType, ref int index, ref int length)
        {
            if ((trimType & TrimType.Start) == TrimType.Start)
            {
                while (length > 0 && char.IsWhiteSpace(text[index]))
                {
                    ++index;
                    --length;
                }
            }
            if ((trimType & TrimType.End) == TrimType.End)
            {
                while (length > 0 && char.IsWhiteSpace(text[index + length - 1]))
                {
                    --length;
                }
            }
        }

        /// <summary>
        /// Splits a command line into arguments: `copy "a b" c` gives copy, a b and c. Null or
        /// empty input gives an empty array.
        /// </summary>
        public static string[] ExtractArgs(string command)
        {
            if (string.IsNullOrEmpty(command))
            {
                return Array.Empty<string>();
            }

            List<string> result = new(); // List of arguments that will be returned

            // Remove empty chars at the start of the command
            command = command.TrimStart();

            try
            {
                // ParseArg leaves index on the next argument or at the end of the text, which ends
                // the loop.
                for (int index = 0; index < command.Length; /* Incremented by ParseArg() */)
                {
                    string argument = ParseArg(command, ref index);
                    result.Add(argument);
                }
            }
            catch (Exception)
            {
            }

            return result.ToArray();
        }

        /// <summary>
        /// Reads one argument starting at index and moves index past it and past the whitespace
        /// that follows.
        /// </summary>
        private static string ParseArg(string text, ref int index)
        {
            if (text[index] == '\"') // Argument in quote?
            {
                int startPos = index + 1;
                int startIndex = startPos;
                do
                {
                    // Searching starts after the opening quote and, after a doubled quote, just
                    // past that pair.
                    int pos = text.IndexOf('\"', startIndex);
                    if (pos == -1)
                    {
                        // No \" found: we assume the user obmitted the closing quote
                        string lastArg = text.Substring(startPos).Replace(Convert.ToString((char)34), Convert.ToString((char)34));
                        index = text.Length;
                        return lastArg;
                    }
                    else if (pos == (text.Length - 1))
                    {
                        // \" found at the end
                        string lastArg = text.Substring(startPos, text.Length - startPos - 1)
                            .Replace
                            (Convert.ToString((char)34), Convert.ToString((char)34));
                        index = text.Length;
                        return lastArg;
                    }
                    else if (text[pos + 1] == '\"')
                    {
                        // \"" found: literal " character
                        // Check for the next "
                        startIndex = (pos + 2);
                    }
                    else
                    {
                        string argument = text.Substring(startPos, pos - startPos).Replace
                            (Convert.ToString((char)34), Convert.ToString((char)34));

                        // A character right after the closing quote, as in "a"b, becomes the start
                        // of the next argument.
                        index = pos + 1; // After closing " character
                        ProcessArg(text, ref index);
                        return argument;
                    }
                } while (startIndex < text.Length);
                // Reached only when a doubled quote ends the text, as in "ab"": the rest of the
                // text is taken.
                string complete = text.Substring(startPos).Replace
                    (Convert.ToString((char)34), Convert.ToString((char)34));
                index = text.Length;
                return complete;
            }
            else
            {
                int startPos = index;
                // Check if there is a separator after the current argument
                int pos = text.IndexOf(' ', index);
                if (pos < 0)
                {
                    // No separator found: last argument
                    int length = text.Length - index;
                    // Trailing whitespace other than spaces is trimmed here: "run\t" gives run.
                    Strings.TrimEx(text, TrimType.End, ref index, ref length);
                    string lastArg = text.Substring(index, length);

                    index = text.Length;
                    return lastArg;
                }
                else
                {
                    string argument = text.Substring(startPos, pos - startPos);
                    index = pos + 1;
                    ProcessArg(text, ref index);
                    return argument;
                }
            }
        }

        /// <summary>
        /// Skips whitespace so index lands on the next argument or at the end of the text.
        /// </summary>
        private static void ProcessArg(string text, ref int index)
        {
            while (index < text.Length && char.IsWhiteSpace(text[index]))
            {
                ++index;
            }
        }
        #endregion

        #region Escaped ASCII parsing
        /// <summary>
        /// Replaces each \N/ whose N parses as a byte with the character of that code, so A\65/B
        /// gives AAB. Text without a following slash, or with a non-number, as in \x/, is left as
        /// it is and the search moves past that backslash.
        /// </summary>
        public static string ParseUdpAsciiString(string value)
        {
            int index = 0;

            while (true)
            {
                // Find first "\"
                int pos = value.IndexOf('\\', index);
                if (pos < 0)
                {
                    break; // nothing left
                }
                index = pos + 1;

                // Find end "/"
                int end = value.IndexOf('/', pos);
                try
                {
                    if (end > pos)
                    {
                        // skip "\"
                        int startIndex = (pos + 1);
                        int length = end - pos - 1;
                        string possiblenumber = value.Substring(startIndex, length);
                        if (byte.TryParse(possiblenumber, out var result))
                        {

                            // A doubled backslash escapes the sequence instead: x\\65/ first fails
                            // to parse \65, then matches at the second backslash and drops it,
                            // leaving x\65/.
                            if (pos == 0 || value[pos - 1] != '\\')
                            {
                                //Replace "\#/" with value
                                startIndex -= 1;
                                length = end;

                                string val = string.Empty;
                                if (startIndex > 0)
                                {
                                    val += value.Substring(0, startIndex);
                                }
                                val += Convert.ToString((char)result);
                                if (length < (value.Length - 1))
                                {
                                    val += value.Substring(length + 1);
                                }

                                value = val;
                                // Scanning resumes at the inserted character.
                                index = startIndex;
                            }
                            else
                            {
                                // Found "\\";
                                startIndex -= 2;
                                // The kept text starts at the second backslash of the pair.
                                length = startIndex + 1;

                                string val = string.Empty;
                                if (startIndex > 0)
                                {
                                    val += value.Substring(0, startIndex);
                                }
                                if (length < value.Length)
                                {
                                    val += value.Substring(length);
                                }

                                value = val;
                                // Scanning resumes after the backslash that was kept, so the
                                // escaped sequence stays literal.
                                index = length;

                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception only ends this pass; the loop goes on with the next backslash.
                    _ = ex;
                }
            }
            return value;
        }
        #endregion
    }
}
