using System.Threading;

namespace WelsaLio
{
	/// <remarks>
	/// use at own risk, SpinLock is extremely fast and efficient but does not support case when same task may try to acquire the lock multiple times before end of first. 
	/// For synchronization of slighty larger data structures it can work pretty fine, just remeber to check invariants for exceptional cases.
	/// </remarks>
	public struct AtomicStruct<T> where T : struct
	{
		private T data;

		private SpinLock _spinlock;
		/// <summary>
		/// SpinLock is a mutable struct stored inline, so an AtomicStruct must be used in place;
		/// any copy gets its own lock.
		/// </summary>
		public void Update(in T value)
		{
			var lockAcquired = false;
			_spinlock.Enter(ref lockAcquired);
			data = value;
			// Exit is called only when Enter reported success.
			if (lockAcquired)
			{
				_spinlock.Exit();
			}
		}

		public T Value
		{
			get
			{
				T result;
				var lockAcquired = false;
				_spinlock.Enter(ref lockAcquired);
				result = data;
				if (lockAcquired)
				{
					_spinlock.Exit();
				}

				return result;
			}
		}
	}
}
