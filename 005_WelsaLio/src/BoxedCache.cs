/*
 * Preallocated boxed true and false values, reusable instead of boxing anew.
 */
using CommunityToolkit.HighPerformance;

namespace WelsaLio
{
	public static class BoxedCache
	{
		public static readonly Box<bool> True = true, False = false;
	}
}
