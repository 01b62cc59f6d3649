/*
 * Linear index searches that return the first matching position or -1: one over a
 * ReadOnlyCollection, and two over struct arrays whose predicate gets each element by readonly
 * reference.
 */
namespace WelsaLio.Extensions;

using System.Collections.ObjectModel;

public static class CollectionExtensions
{
    public static int FindIndex<T>(this ReadOnlyCollection<T> collection, Predicate<T> predicate)
    {
        if (collection == null)
        {
            throw new ArgumentNullException(nameof(collection));
        }

        if (predicate == null)
        {
            throw new ArgumentNullException(nameof(predicate));
        }

        for (int i = 0; i < collection.Count; i++)
        {
            if (predicate(collection[i]))
            {
                return i;
            }
        }

        return -1;
    }

    /// <summary>
    /// Searches the whole array by delegating to the ranged overload with start 0 and count equal
    /// to the length.
    /// </summary>
    public static int FindIndex<T>(this T[] array, RefPredicate<T> match) where T : struct
    {
        if (array == null)
        {
            throw new ArgumentNullException(nameof(array));
        }

        return FindIndex<T>(array, 0, array.Length, match);
    }

    /// <summary>
    /// Searches only the range startIndex to startIndex + count - 1 and returns an absolute index
    /// into the array, not an offset within that range.
    /// </summary>
    public static int FindIndex<T>(this T[] array, int startIndex, int count, RefPredicate<T> match) where T : struct
    {
        if (array == null)
        {
            throw new ArgumentNullException(nameof(array));
        }

        // startIndex equal to the length is allowed; with count 0 the loop never runs and the
        // result is -1.
        if (startIndex < 0 || startIndex > array.Length)
        {
            throw new ArgumentOutOfRangeException(nameof(startIndex));
        }

        // Written as a subtraction so startIndex + count cannot overflow; for length 10, start 8
        // and count 3, 8 > 7 throws.
        if (count < 0 || startIndex > array.Length - count)
        {
            throw new ArgumentOutOfRangeException(nameof(count));
        }

        if (match == null)
        {
            throw new ArgumentNullException(nameof(match));
        }

        int num = startIndex + count;
        for (int i = startIndex; i < num; i++)
        {
            ref T reference = ref array[i];
            // The element is passed with in, as a readonly reference rather than a copy of the
            // struct.
            if (match.Invoke(in reference))
            {
                return i;
            }
        }

        return -1;
    }
}
