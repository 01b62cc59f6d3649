/*
 * An immutable ratio of two ints, used to scale int and long values and parsed from two integers
 * separated by a space.
 */
using System;

namespace WelsaLio;

public readonly struct Rational
{
    private readonly int numerator;
    private readonly int denominator;

    public Rational(int numerator, int denominator)
    {
        this.numerator   = numerator;
        this.denominator = denominator;
    }

    public int Numerator => numerator;
    public int Denominator => denominator;

    /// <summary>
    /// The value is multiplied by numerator/denominator in float and truncated toward zero; for
    /// example, 10 * (3, 2) gives 15. The division operator multiplies by denominator/numerator
    /// instead, so 10 / (3, 2) gives 6.
    /// </summary>
    public static int operator *(int a, Rational b) { return (int)(a * (float)b.numerator / b.denominator); }
    public static int operator /(int a, Rational b) { return (int)(a * (float)b.denominator / b.numerator); }

    /// <summary>
    /// Long overloads use double rather than float for the intermediate value.
    /// </summary>
    public static long operator *(long a, Rational b) { return (long)(a * (double)b.numerator / b.denominator); }
    public static long operator /(long a, Rational b) { return (long)(a * (double)b.denominator / b.numerator); }

    public static Rational Parse(ReadOnlySpan<char> input)
    {
        // Empty input throws ArgumentNullException, not FormatException.
        if (input.IsEmpty)
            throw new ArgumentNullException("input");

        // Only the first space splits the text, and whitespace after it is skipped, so "30000
        // 1001" parses as 30000/1001.
        int indexFractionSeparator = input.IndexOf(' ');
        if (indexFractionSeparator < 0 || indexFractionSeparator == input.Length)
            throw new FormatException(input.ToString() + " is not a valid number.");

        int decimalStartPosition = -1;
        for (int i = indexFractionSeparator + 1; i < input.Length; i++)
        {
            if (!Char.IsWhiteSpace(input[i]))
            {
                decimalStartPosition = i;
                break;
            }
        }

        // Input such as "5 " with only whitespace after the space fails here.
        if (decimalStartPosition < 0)
            throw new FormatException(input.ToString() + " is not a valid number.");

        ReadOnlySpan<char> numeratorSpan   = input.Slice(0, indexFractionSeparator);
        ReadOnlySpan<char> denominatorStan = input.Slice(decimalStartPosition);

        // Everything before the first space must parse as an int, so a leading space leaves an
        // empty numerator and throws.
        if (!Int32.TryParse(numeratorSpan, out int parsedNumerator))
        {
            throw new FormatException(numeratorSpan.ToString() + " is not a valid number: " + input.ToString());
        }

        if (!int.TryParse(denominatorStan, out int parsedDecimal))
        {
            throw new FormatException(denominatorStan.ToString() + " is not a valid number: " + input.ToString());
        }

        // Converting to a fraction.
        return new Rational(parsedNumerator, parsedDecimal);
    }
}
