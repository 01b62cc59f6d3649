/*
 * Collects string helpers: shared encodings and a file-name comparer, hex conversion between byte
 * arrays and text, command-line style argument splitting, "/key:value" lookup, and expansion of
 * bracketed byte codes in UDP messages. ExtractArgs drives ReadNextArg, which uses SkipWhiteSpace
 * and TrimRange to move one shared position through the text. The other public methods stand
 * alone.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace WelsaLio;

public static partial class Strings
{
    [Flags]
    private enum TrimSides : byte
    {
        None = 0,
        Left = 1,
        Right = 2,
        Both = Left | Right
    }

    private static readonly Encoding _win1252Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252);
    /// <summary>
    /// Both encodings are created without a byte order mark preamble, and the Unicode one is
    /// little-endian.
    /// </summary>
    private static readonly Encoding _utf8WithoutBom = new UTF8Encoding(false);
    private static readonly Encoding _unicodeWithoutBom = new UnicodeEncoding(false, false);
    /// <summary>
    /// On Windows, file names compare ignoring case under the current culture; elsewhere case
    /// matters.
    /// </summary>
    private static readonly StringComparer _platformFileComparer = RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
                            ? StringComparer.CurrentCultureIgnoreCase
                            : StringComparer.CurrentCulture;

    /// <summary>
    /// Narrows start and length in place by stepping past whitespace on the chosen sides; nothing
    /// is copied, and a range of only whitespace ends with length 0.
    /// </summary>
    private static void TrimRange(string text, TrimSides sides, ref int start, ref int length)
    {
        // Left
        if ((sides & TrimSides.Left) == TrimSides.Left)
        {
            while (length > 0 && char.IsWhiteSpace(text[start]))
            {
                ++start;
                --length;
            }
        }
        // Right
        if ((sides & TrimSides.Right) == TrimSides.Right)
        {
            while (length > 0 && char.IsWhiteSpace(text[start + length - 1]))
            {
                --length;
            }
        }
    }

    private static void SkipWhiteSpace(string text, ref int index)
    {
        while (index < text.Length)
        {
            if (!char.IsWhiteSpace(text[index]))
            {
                break;
            }
            ++index;
        }
    }

    /// <summary>
    /// Reads one argument at position and leaves position at the next argument or at the end. A
    /// quoted argument runs to the next lone quote, with doubled quotes kept as one: for "a""b" c
    /// the quote at 2 is followed by another, so the search resumes at 4, finds the closing quote
    /// at 5, returns a"b and moves position past the space to 7. An unclosed quote takes the rest
    /// of the text.
    /// </summary>
    private static string ReadNextArg(string text, ref int position)
    {
        if (text[position] == '"')
        {
            var start0 = position + 1;
            var startFind = start0;
            int nextIndex;
            string o;
            string p;
            do
            {
                nextIndex = text.IndexOf('"', startFind);
                if (nextIndex == -1)
                {
                    o = text.Substring(start0).Replace("\"\"", "\"");
                    position = text.Length;
                    return o;
                }
                else if (nextIndex == text.Length - 1)
                {
                    o = text.Substring(start0, text.Length - start0 - 1).Replace("\"\"", "\"");
                    position = text.Length;
                    return o;
                }
                else if (text[nextIndex + 1] == '"')
                {
                    startFind = nextIndex + 2;
                    continue;
                }
                else
                {
                    o = text.Substring(start0, nextIndex - start0).Replace("\"\"", "\"");
                    position = nextIndex + 1;
                    SkipWhiteSpace(text, ref position);
                    return o;
                }
            } while (startFind < text.Length);

            p = text.Substring(start0).Replace("\"\"", "\"");
            position = text.Length;
            return p;
        }

        // Unquoted arguments end at the first space only; SkipWhiteSpace then moves past any
        // further whitespace so the next call starts on a non-space character.
        var nextSpace = text.IndexOf(' ', position);
        if (nextSpace < 0)
        {
            // The last argument has trailing whitespace cut off; leading whitespace was already
            // skipped by the caller or an earlier call.
            var rLen = text.Length - position;
            TrimRange(text, TrimSides.Right, ref position, ref rLen);
            var r = text.Substring(position, rLen);
            position = text.Length;
            return r;
        }
        var result = text.Substring(position, nextSpace - position);

        position = nextSpace + 1;
        SkipWhiteSpace(text, ref position);

        return result;
    }

    public static Encoding Win1252Encoding => _win1252Encoding;

    public static Encoding UTF8WithoutBOM => _utf8WithoutBom;

    public static Encoding UnicodeWithoutBOM => _unicodeWithoutBom;

    public static byte HexToByte(char hexChar)
    {
        // Characters below 'A' are read as digits relative to '0' and the rest as letters counted
        // from 10, so 'B' gives 11; '0' to '9' and 'A' to 'F' give 0 to 15.
        var a = hexChar < 'A' ? hexChar - '0' : 10 + (hexChar - 'A');
        var val = (byte)a;
        return val;
    }

    public static string BufferToHex(byte[] buffer, bool invertHalf)
    {
        string r;
        var hex = string.Empty;
        for (var i = 0; i < buffer.Length; ++i)
        {
            // BitConverter.ToString for a single byte yields two uppercase hex digits with no
            // dash, so 0x0A gives "0A".
            hex += BitConverter.ToString(buffer, i, 1);
        }
        if (invertHalf)
        {
            // Swaps the two halves of the hex text, so bytes 0x0A 0x1B give "1B0A" instead of
            // "0A1B".
            var halfStrLen = hex.Length / 2;
            r = hex.Substring(halfStrLen) + hex.Substring(0, halfStrLen);
        }
        else
        {
            r = hex;
        }
        return r;
    }

    public static byte[] HexToBuffer(string inputHex, bool invert)
    {
        // invert undoes the half swap of BufferToHex before decoding, turning "1B0A" back into
        // "0A1B".
        if (invert)
        {
            var inputHexStrLen = inputHex.Length / 2;
            inputHex = inputHex.Substring(inputHexStrLen) + inputHex.Substring(0, inputHexStrLen);
        }
        var inputSpan = inputHex.AsSpan();
        var outputBytes = new byte[inputSpan.Length / 2];
        for (int j = 0, k = 0; j < inputSpan.Length; j += 2, k++)
        {
            // Each pair is read high digit then low digit: "1B" gives (1 << 4) + 11, which is 27.
            outputBytes[k] = (byte)((HexToByte(inputSpan[j + 1])) + (HexToByte(inputSpan[j + 0]) << 4));
        }
        return outputBytes;
    }

    public static ReadOnlySpan<char> GetValueFromCommand(string command, string key)
    {
        return GetValueFromCommand(command.AsSpan(), key.AsSpan());
    }

    public static ReadOnlySpan<char> GetValueFromCommand(ReadOnlySpan<char> commandSpan, string key)
    {
        return GetValueFromCommand(commandSpan, key.AsSpan());
    }

    /// <summary>
    /// Finds the first token containing "/key:" and returns what follows it in that token, as a
    /// slice of commandSpan. Tokens are split on spaces and tabs, or run between double quotes; for
    /// run /name:foo /x:1 and key name the result is foo, and an empty span means no match.
    /// </summary>
    public static ReadOnlySpan<char> GetValueFromCommand(ReadOnlySpan<char> commandSpan, ReadOnlySpan<char> key)
    {
        Span<char> keySpan = stackalloc char[key.Length + 2];

        /* format of keySpan
         * -----------------
         * | / | ( Key ) | : |
         * -----------------
         */
        keySpan[0] = '/';
        key.CopyTo(keySpan.Slice(1, key.Length));
        keySpan[^1] = ':';

        var isDone = false;
        var result = ReadOnlySpan<char>.Empty;
        while (!isDone)
        {
            commandSpan = commandSpan.TrimStart();
            if (commandSpan.Length == 0)
                break;

            var nextSpan = ReadOnlySpan<char>.Empty;
            if (commandSpan[0] == '"')
            {
                var nextEndIndex = commandSpan.Slice(1).IndexOf('"');
                nextSpan = nextEndIndex < 0
                    ? commandSpan.Slice(1)
                    : commandSpan.Slice(1, nextEndIndex);
                // Moves past the opening quote, the content and the closing quote.
                commandSpan = commandSpan.Slice(2 + nextEndIndex);
            }
            else
            {
                var seperatorIndex = -1;
                for (var i = 0; seperatorIndex < 0 && i < commandSpan.Length; ++i)
                {
                    var c = commandSpan[i];
                    if (c == ' ' || c == '\t')
                    {
                        seperatorIndex = i;
                        break;
                    }
                }
                if (seperatorIndex < 0)
                {
                    nextSpan = commandSpan;
                    commandSpan = default;
                }
                else
                {
                    nextSpan = commandSpan.Slice(0, seperatorIndex);
                    commandSpan = commandSpan[(seperatorIndex + 1)..];
                }
            }

            if (!nextSpan.IsEmpty)
            {
                var foundKeyStart = nextSpan.IndexOf(keySpan);
                if (foundKeyStart >= 0)
                {
                    isDone = true;
                    result = nextSpan[(foundKeyStart + keySpan.Length)..];
                }
            }
        }

        return result;
    }

    public static StringComparer PlatformFileComparer => _platformFileComparer;

    /// <summary>
    /// Extracts command line arguments from the given command into an array of strings.
    ///
    /// The command line is able to parse strings with the Command Prompt escape rules.
    /// </summary>
    /// <param name="command">
    /// The command string to parse for arguments.
    /// </param>
    /// <returns>
    /// An array containing the command line arguments.
    /// </returns>
    public static string[] ExtractArgs(string command)
    {
        // A null or empty command gives an empty array.
        if (string.IsNullOrEmpty(command))
        {
            return Array.Empty<string>();
        }

        var args = new List<string>();
        command = command.TrimStart();

        // An exception while reading ends the loop, and the arguments read so far are still
        // returned.
        try
        {
            for (var i = 0; i < command.Length;)
            {
                var nextArg = ReadNextArg(command, ref i);
                args.Add(nextArg);
            }
        }
        catch (Exception)
        {
            // Ignored
        }

        return args.ToArray();
    }

    #region Classic UDP Messages Parsing

    /**
     *  Converts udp string into corresponding characters
     *  returns the converted version
     **/
    public static string ParseUdpAsciiString(string value)
    {
        // get index of start bracket
        var startBracket = 0;
        // Replaces each [n], where n parses as a byte, with the character of that code, so a[65]b
        // becomes aAb. A backslash before the bracket instead removes the backslash and keeps the
        // brackets, so a\[65]b becomes a[65]b. Brackets whose content is not a byte are left as
        // they are.
        for (; ; )
        {
            // search for first bracket
            var start = value.IndexOf("[", startBracket);
            if (start < 0)
                break;

            // setup start bracket
            startBracket = start + 1;
            // search end bracket
            var end = value.IndexOf("]", start);

            try
            {
                // check to see if bracket is before an ending bracket
                if (end > start)
                {
                    // get length of string from start
                    var strStart = start + 1;
                    var strLength = end - start - 1;
                    var numStr = value.Substring(strStart, strLength);
                    // get value of number
                    if (byte.TryParse(numStr, out var ch))
                    {
                        // make sure character is not preceded by a backslash
                        if (start == 0 || value[start - 1] != '\\')
                        {
                            // backtrack start and end to include brackets
                            strStart -= 1;
                            // strLength is reused as the index of the closing bracket; the text
                            // after it is appended and the next search restarts at the inserted
                            // character.
                            strLength = end;

                            // up to start character
                            var preString = string.Empty;
                            if (strStart > 0)
                                preString = value.Substring(0, strStart);
                            preString += Convert.ToString((char)ch);

                            if (strLength < value.Length - 1)
                                preString += value.Substring(strLength + 1);

                            // update value
                            value = preString;

                            // set next start to start index
                            startBracket = strStart;
                        }
                        else
                        {
                            // otherwise, just strip off backslash
                            strStart -= 2; // back up one from character
                            // strStart now points at the backslash and strLength just past it, so
                            // only the backslash is dropped and the next search begins after the
                            // opening bracket.
                            strLength = strStart + 1;

                            var preString = string.Empty;
                            if (strStart > 0)
                                preString = value.Substring(0, strStart);
                            if (strLength < value.Length)
                                preString += value.Substring(strLength);

                            // update value
                            value = preString;

                            // start next search after bracket
                            startBracket = strLength;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception from the substring steps is discarded, and since startBracket
                // already moved past this bracket the loop goes on with the next one.
                _ = ex;
            }
        }

        return value;
    }
    #endregion
}
