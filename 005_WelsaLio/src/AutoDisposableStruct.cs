/*
 * Stack-only wrapper that keeps a Ref<T> to a caller's disposable struct variable; it defines only
 * the constructor.
 */
using System;
using CommunityToolkit.HighPerformance;

namespace WelsaLio
{
	public readonly ref struct AutoDisposableStruct<T> where T : struct, IDisposable
	{
		private readonly Ref<T> _dataRef;

		public AutoDisposableStruct(ref T data)
		{
			_dataRef = new(ref data);
		}
	}
}
