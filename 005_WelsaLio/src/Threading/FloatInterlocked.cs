using System;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Threading;

namespace WelsaLio.Threading
{
    /// <summary>
    /// Provides atomic operations for float.
    /// </summary>
    public sealed class FloatInterlocked
    {
        /// <summary>
        /// Despite its name, this combiner adds; Morph applies it atomically to the field's current
        /// value.
        /// </summary>
        private static readonly Morpher.MorpherFunc<float, float, float> Comparison = (
            static (float a, float b, out float c) =>
            {
                c = a + b;
                return c;
            }
        );

        /// <summary>
        /// MathF.Max returns NaN if either input is NaN, so a NaN argument makes the stored value
        /// NaN.
        /// </summary>
        private static readonly Morpher.MorpherFunc<float, float, float> Maximum = (
            static (float a, float b, out float c) =>
            {
                c = MathF.Max(a, b);
                return c;
            }
        );

        /// <summary>
        /// Adds two float values as an atomic operation.
        /// </summary>
        /// <returns>The new value of field.</returns>
        public static float Add(ref float field, float addendum)
        {
            // Returns the value actually stored, e.g. field 1.5 plus 2 yields 3.5, even when other
            // threads race.
            return Morpher.Morph(ref field, addendum, Comparison);
        }

        /// <summary>
        /// Choose the larger of two float values as an atomic operation.
        /// </summary>
        /// <returns>The new value of field.</returns>
        public static float Max(ref float field, float float2)
        {
            // Only Morph's result is returned; the value read here is discarded.
            float _ = Volatile.Read(in field),
                  comparand = Morpher.Morph(ref field, float2, Maximum);

            return comparand;
        }
    }
}
