/*
 * Guard helpers that throw when a condition is true or a value is null; NotNull lets the compiler
 * treat value as non-null after ThrowWhenNull returns.
 */
using System;
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;

namespace WelsaLio
{
    public static class ThrowHelpers
    {
        public static void ThrowInvalidOperationException(bool condition) 
        {
            if (condition)
            {
                throw new InvalidOperationException();
            }
        }

        public static void ThrowObjectDisposedException(bool condition) 
        {
            if (condition)
            {
                throw new ObjectDisposedException(null);
            }
        }

        public static void ThrowWhenNull
        (
            [NotNull] object? value,
            string valueExpression = "")
        {
            if (value is null)
            {
                // The reported parameter name is always "value"; valueExpression becomes the
                // exception message.
                throw new ArgumentNullException(nameof(value), valueExpression);
            }
        }
    }
}
