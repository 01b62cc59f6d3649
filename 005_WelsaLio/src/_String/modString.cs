/*
 * String helpers that wrap a value in a character, with _DoubleQuoteEnclose using a double quote,
 * and that remove every listed character from a string.
 */
namespace WelsaLio._String
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modString
    {
        public enum EnumStringRemove
        {
            /// <summary>
            /// Removes every occurrence of each of the given characters.
            /// </summary>
            Chars
        }

        /// <summary>
        /// A null Value concatenates as empty, so it yields just the two enclosing characters.
        /// </summary>
        public static string _CharEnclose(string Value, char Enclose)
        {
            return Enclose + Value + Enclose;
        }

        public static string _DoubleQuoteEnclose(string Value)
        {
            return _CharEnclose(Value, '"');
        }

        public static string _Remove(EnumStringRemove Type, string Value, string Remove)
        {
            // Null or empty input comes back unchanged; otherwise removing "-" from "a-b-c" gives
            // "abc".
            if (string.IsNullOrEmpty(Value) || string.IsNullOrEmpty(Remove))
                return Value;
            var sb = new System.Text.StringBuilder(Value.Length);
            foreach (char c in Value)
            {
                if (Remove.IndexOf(c) < 0)
                    sb.Append(c);
            }
            return sb.ToString();
        }
    }
}
