namespace WelsaLio;

// The table of hidden strings that StateMachine reads is not in the sources: Get is written with
// the called member only and returns String.Empty.
public static partial class Strings
{
    internal static string Get(int id) => string.Empty;
}
