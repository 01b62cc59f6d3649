/*
 * Removes one element by allocating an array one shorter and replacing the caller's reference;
 * with copyOnlyItemsBefore set, only items before the index are copied and later slots stay
 * default.
 */
using System;
using System.Runtime.CompilerServices;

namespace WelsaLio
{
	public static class Arrays
	{
		public static void RemoveAt<T>(ref T[] source, int indexToRemove)
		{
			RemoveAt<T>(ref source, indexToRemove, false);
		}

		public static void RemoveAt<T>(ref T[] source, int indexToRemove, bool copyOnlyItemsBefore)
		{
			T[] dest = new T[source.Length - 1];
			if (indexToRemove > 0)
				Array.Copy(source, dest, indexToRemove);

			if (indexToRemove < dest.Length && !copyOnlyItemsBefore)
				Array.Copy(source, indexToRemove + 1, dest, indexToRemove, source.Length - indexToRemove - 1);

			source = dest;
		}
	}
}
